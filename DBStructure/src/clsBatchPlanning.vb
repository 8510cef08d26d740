Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIAGrid

''' <summary>
''' An instance carries one run's state. Within this class the Planned lists are emptied only in
''' RemoveProcessingSchedules, while InitializeProcessing resets just the block count, so a run that
''' skips the removal (for example a pure replay of completions) appends to whatever an earlier run
''' on the same instance left behind.
''' </summary>
Public Class clsBatchPlanning


    ''' <summary>
    ''' The three mode fields start at 0 and are set through ScheduleContents, ScheduleType and
    ''' ScheduleFlags; InitializeProcessing stops with an ERROR message when contents or type still
    ''' holds its enum's unset value.
    ''' </summary>
    Private _eScheduleContents As eBatchSchedulingContents = 0
    Private _eSchedudeType As eBatchSchedulingType = 0
    Private _eScheduleFlags As eBatchSchedulingFlags = 0
    Private _lBatchCardID As Long = 0
    ''' <summary>
    ''' StampCurrentSchedule replaces this with the identity of each new database row whenever it is
    ''' positive, so after a database run it names the last inserted plan rather than the one the
    ''' caller passed in.
    ''' </summary>
    Private _lBatchCardPlanID As Long = 0
    ''' <summary>
    ''' When positive, InitializeProcessing narrows the candidate list to this single work centre
    ''' and LoadBufferCurrentSchedules loads only its rows, so other work centres are invisible to a
    ''' buffered search.
    ''' </summary>
    Private _lToWorkCentreID As Long = 0
    ''' <summary>
    ''' Key into _Buffer_Shifts for the shift a forced placement starts in;
    ''' DetermineExactStartingTime and FillChosenShiftsWithSelection index the buffer with it
    ''' directly, so it must be present there.
    ''' </summary>
    Private _lToShiftID As Long = 0
    ''' <summary>
    ''' Earliest start. Required unless aligning, and moved later by FindBatchSchedule's retry loop,
    ''' by ProcessPreparation when it finds a run of shifts, and by the completion replay when
    ''' completions fall short of the quantity.
    ''' </summary>
    Private _dtOnOrAfter As Nullable(Of Date)
    ''' <summary>
    ''' Optional deadline. When set it must be strictly after the start; it bounds the retry loop,
    ''' the day stepping in FindBatchCardPlanSchedule, ProcessPreparation's search and the end of
    ''' the window LoadBufferCurrentSchedules loads.
    ''' </summary>
    Private _dtReadyBefore As Nullable(Of Date)
    ''' <summary>
    ''' Shift-level start for the search; FindBatchCardPlanSchedule falls back to DatePossibleStart
    ''' when this is Nothing.
    ''' </summary>
    Private _dtShiftCanStartOn As Nullable(Of Date)

    ''' <summary>
    ''' Working objects for the card being scheduled. InitializeProcessing replaces them from the
    ''' buffers or the database, and FillChosenShiftsWithSelection swaps _typBatchCard and
    ''' _typProcedure for each card it places, so later helpers always read the card currently being
    ''' handled.
    ''' </summary>
    Private _typBatchCard As New cls_VALLATRO_BatchCard
    Private _typBatchCardPlan As New cls_VALLATRO_BatchCardPlan
    Private _typProcedure As New cls_VALLATRO_Procedure
    Private _typWorkCentre As New cls_MFG_WorkCentre
    ''' <summary>
    ''' The card's default work-centre link, chosen in InitializeProcessing. Its _WorkCentre is the
    ''' centre searched first, and the one ForceBatchSchedule's helpers, ProcessPreparation and the
    ''' retry loop search exclusively.
    ''' </summary>
    Private _typDefFMWorkCentre As cls_VALLATRO_FMWorkCentre
    Private _glFMWorkCentres As List(Of cls_VALLATRO_FMWorkCentre) 'The list of Work Centres that this Batch can run on (in vf_VALLATRO_WorkCentre)
    Private _bHasAlternativeWorkCentres As Boolean  'True if there are additional/alternative Work Centres available, False if Only one Work Centre
    ''' <summary>
    ''' True only while AlignRealSchedule runs. InitializeProcessing then skips the first-shift plan
    ''' lookup, the reconciliation, the date checks, the lock checks and the zero-preference error,
    ''' and removes existing schedules without prompting even in NoWrite mode.
    ''' </summary>
    Private _bAligningRealSchedule As Boolean = False
    ''' <summary>
    ''' Set when a user declines deletion, a lock is found, or a removal or lock step fails; exposed
    ''' as CanceledNoChange so a caller can tell a cancel from a search that found no time.
    ''' </summary>
    Private _bCanceledWithoutChange As Boolean = False
    Private _bModifiedScheduleToMatchReal As Boolean = False
    ''' <summary>
    ''' Set by ProcessBatchWhenCannotBeScheduled when recorded completions cover the card's whole
    ''' quantity.
    ''' </summary>
    Private _bScheduleOfRealProduction As Boolean = False
    ''' <summary>
    ''' Both values are stamped onto every plan row. RemoveProcessingSchedules can refresh them from
    ''' the rows it deletes, and StampCurrentSchedule takes TopMostMasterBatchID from the first
    ''' buffered plan of the same card.
    ''' </summary>
    Private _lTopMostMasterBatchID As Long = 0
    Private _iThisBatchCardDepth As Integer = 0
    ''' <summary>
    ''' Hours taken off a shift's work hours when judging whether a whole batch fits, and the amount
    ''' a partial fit must exceed; with 0 any free time counts.
    ''' </summary>
    Private _decReduceTimeAvailableInEmptyShiftByHours As Decimal = 0
    ''' <summary>
    ''' Hours held back from a partial fit in ExamineWorkCentre; with 0 a partial block uses every
    ''' free hour in the shift.
    ''' </summary>
    Private _decReduceBatchTimeFitShiftByHours As Decimal = 0
    ''' <summary>
    ''' Fraction by which a fixed-capacity work centre may overrun the free hours: with 0.1, 4 free
    ''' hours accept a need of up to 4.4 hours.
    ''' </summary>
    Private _decAllowExtraAvailableTimeforFixCapWCPercent = 0.1

    ''' <summary>
    ''' When True, plans live only in _dtvCurrentSchedules and removals revert that view; when
    ''' False, StampCurrentSchedule inserts or updates database rows, GetAvailableTimeInShift
    ''' queries the database and removals delete rows.
    ''' </summary>
    Private _bUseFileWriteBuffers As Boolean = False

    ''' <summary>
    ''' Gates the search of other work centres in FindBatchCardPlanSchedule and the
    ''' alternative-centre warnings in InitializeProcessing; as a Boolean field it starts False.
    ''' </summary>
    Private _bAllowAlternativeWorkCentres As Boolean
    Public Property _UseWriteFileBuffer() As Boolean
        Get
            Return _bUseFileWriteBuffers
        End Get
        Set(ByVal value As Boolean)
            _bUseFileWriteBuffers = value
        End Set
    End Property

    ''' <summary>
    ''' When True, a block after the first that finds no shift ends FindBatchCardPlanSchedule with
    ''' the contiguity flag if ExamineWorkCentre reported bNextDayOnly, and ProcessPreparation is
    ''' allowed to search for a contiguous run.
    ''' </summary>
    Private _bOptionKeepProductContiguous As Boolean = True
    ''' <summary>
    ''' Shifts keyed by shift ID. FindNextAvailableShift, FindPreviousAvailableShift and the
    ''' forced-placement helpers index it directly, so every shift of a searched work centre must be
    ''' present; helpers call Clone on an entry before setting its StartTime and EndTime.
    ''' InitializeProcessing loads all shifts when it is Nothing.
    ''' </summary>
    Private _sdBuffer_Shift As SortedDictionary(Of Long, cls_Shift)
    Public Property _Buffer_Shifts() As SortedDictionary(Of Long, cls_Shift)
        Get
            Return _sdBuffer_Shift
        End Get
        Set(ByVal value As SortedDictionary(Of Long, cls_Shift))
            _sdBuffer_Shift = value
        End Set
    End Property
    ''' <summary>
    ''' Passed to clsPlanningCommon.GetBatchCardFromBuffer, and walked by
    ''' FillChosenShiftsWithSelection when no plans are buffered, so a forced run over several cards
    ''' needs them all here.
    ''' </summary>
    Private _sdBuffer_BatchCard As SortedDictionary(Of Long, cls_VALLATRO_BatchCard) 'Batch Cards being processed/produced
    Public Property _Buffer_BatchCards() As SortedDictionary(Of Long, cls_VALLATRO_BatchCard)
        Get
            Return _sdBuffer_BatchCard
        End Get
        Set(ByVal value As SortedDictionary(Of Long, cls_VALLATRO_BatchCard))
            _sdBuffer_BatchCard = value
        End Set
    End Property
    ''' <summary>
    ''' Optional plan buffer keyed by plan ID. In FirstShiftOnly it supplies the plan and can supply
    ''' the card ID; for MasterBatchSchedule RemoveSchedules deletes every ID in it;
    ''' ForceBatchSchedule's helpers group it by card and treat its IDs as the plans being moved.
    ''' </summary>
    Private _sdBuffer_BatchCardPlan As SortedDictionary(Of Long, cls_VALLATRO_BatchCardPlan) 'Batch Card Plans (Review Details)
    Public Property _Buffer_BatchCardPlan() As SortedDictionary(Of Long, cls_VALLATRO_BatchCardPlan)
        Get
            Return _sdBuffer_BatchCardPlan
        End Get
        Set(ByVal value As SortedDictionary(Of Long, cls_VALLATRO_BatchCardPlan))
            _sdBuffer_BatchCardPlan = value
        End Set
    End Property
    ''' <summary>
    ''' Passed to clsPlanningCommon.GetProcedureFromBuffer with the card's procedure ID.
    ''' </summary>
    Private _sdBuffer_Procedure As SortedDictionary(Of Long, cls_VALLATRO_Procedure)  'Buffer procedures
    Public Property _Buffer_Procedures() As SortedDictionary(Of Long, cls_VALLATRO_Procedure)
        Get
            Return _sdBuffer_Procedure
        End Get
        Set(ByVal value As SortedDictionary(Of Long, cls_VALLATRO_Procedure))
            _sdBuffer_Procedure = value
        End Set
    End Property
    ''' <summary>
    ''' Keyed by formula ID. When set, InitializeProcessing indexes it with the card's formula, so
    ''' that key must exist or the run stops with an exception reported through the handler.
    ''' </summary>
    Private _sdBuffer_FMWorkCentre As SortedDictionary(Of Long, List(Of cls_VALLATRO_FMWorkCentre))
    Public Property _Buffer_FMWorkCentres() As SortedDictionary(Of Long, List(Of cls_VALLATRO_FMWorkCentre))
        Get
            Return _sdBuffer_FMWorkCentre
        End Get
        Set(ByVal value As SortedDictionary(Of Long, List(Of cls_VALLATRO_FMWorkCentre)))
            _sdBuffer_FMWorkCentre = value
        End Set
    End Property
    ''' <summary>
    ''' Unavailable dates keyed by date; loaded once in InitializeProcessing for the Unavailable
    ''' type only and handed to clsUnavailableDates.IsDayUnavailable by the shift searches.
    ''' </summary>
    Private _sdBuffer_UnavailableDates As SortedDictionary(Of DateTime, List(Of cls_UnavailableDates))
    Public Property _Buffer_UnavailableDates() As SortedDictionary(Of DateTime, List(Of cls_UnavailableDates))
        Get
            Return _sdBuffer_UnavailableDates
        End Get
        Set(ByVal value As SortedDictionary(Of DateTime, List(Of cls_UnavailableDates)))
            _sdBuffer_UnavailableDates = value
        End Set
    End Property
    ''' <summary>
    ''' Two-level cache from product ID, then procedure ID, to the procedure's finished-product rate
    ''' row; GetBatchCardDuration creates and fills it on demand.
    ''' </summary>
    Private _sdBuffer_ProcFinProd As SortedDictionary(Of Long, SortedDictionary(Of Long, cls_VALLATRO_ProcedureFinProduct))
    Public Property _Buffer_ProcFinProd() As SortedDictionary(Of Long, SortedDictionary(Of Long, cls_VALLATRO_ProcedureFinProduct))
        Get
            Return _sdBuffer_ProcFinProd
        End Get
        Set(ByVal value As SortedDictionary(Of Long, SortedDictionary(Of Long, cls_VALLATRO_ProcedureFinProduct)))
            _sdBuffer_ProcFinProd = value
        End Set
    End Property
    ''' <summary>
    ''' Created empty so StampCurrentSchedule can cache each work centre the first time it reads
    ''' one.
    ''' </summary>
    Private _sdBuffer_WorkCentre As New SortedDictionary(Of Long, cls_MFG_WorkCentre)
    Public Property _Buffer_WorkCentres() As SortedDictionary(Of Long, cls_MFG_WorkCentre)
        Get
            Return _sdBuffer_WorkCentre
        End Get
        Set(ByVal value As SortedDictionary(Of Long, cls_MFG_WorkCentre))
            _sdBuffer_WorkCentre = value
        End Set
    End Property
    ''' <summary>
    ''' Completion DataSets keyed by batch card ID, filled by GetBatchCardCompletions. The cached
    ''' set itself is returned, so any edit to it is seen by every later reader.
    ''' </summary>
    Private _sdBuffer_CompletionsByShift As SortedDictionary(Of Long, DataSet)
    Public Property _Buffer_CompletionsByShift() As SortedDictionary(Of Long, DataSet)
        Get
            Return _sdBuffer_CompletionsByShift
        End Get
        Set(ByVal value As SortedDictionary(Of Long, DataSet))
            _sdBuffer_CompletionsByShift = value
        End Set
    End Property

    ''' <summary>
    ''' Many helpers set RowFilter on this shared view; ProcessBatchWhenCannotBeScheduled,
    ''' UpdateBufferCurrentSchedules, DetermineExactStartingTime and AnyCurrentItemsDisplaced set it
    ''' back to empty when done.
    ''' </summary>
    Private _dtvCurrentSchedules As DataView    'TEMP Store of the currently scheduled batches

    ''' <summary>
    ''' INFO lines and most WARN lines are added only when their switch is on; ERROR lines and the
    ''' status WARN lines in InitializeProcessing are always added.
    ''' </summary>
    Private _bGenerateWARNMessages As Boolean = True
    Private _bGenerateINFOMessages As Boolean = True
    ''' <summary>
    ''' Each entry is one message ending in vbNewLine and prefixed ERROR:, WARN: or INFO:.
    ''' </summary>
    Private _alErrorMessages As New ArrayList

    ''' <summary>
    ''' Once-only lists holding the keys already warned about (procedure, formula, work centre,
    ''' fixed-capacity link, work-centre and shift pair), so a repeated problem gives one message
    ''' per key; callers can share them across instances through the matching properties.
    ''' </summary>
    Private _gllWarn_UnitsPerHour_ProcedureID As New List(Of Long)
    Private _gllWarn_NoAlternativeWC_FormulaID As New List(Of Long)
    Private _gllWarn_NoPreferredShift_WCID As New List(Of Long)
    Private _gllWarn_UnavailableDates As New List(Of Long)
    Private _gllWarn_WCFixedCapacity As New List(Of Long)
    Private _gltypWarn_WCFixedCapacityCannotFitShift As New List(Of clsPlanningCommon.clsWCShift)

    ''' <summary>
    ''' Number of blocks stamped in this run. StampCurrentSchedule uses it to reach the last block
    ''' when merging, and FindBatchCardPlanSchedule treats 0 as the card's first block.
    ''' </summary>
    Private _iNumberScheduledBlocks As Integer
    Public Property _ProcedureWarnings() As List(Of Long)
        Get
            Return _gllWarn_UnitsPerHour_ProcedureID
        End Get
        Set(ByVal value As List(Of Long))
            _gllWarn_UnitsPerHour_ProcedureID = value
        End Set
    End Property
    Public Property _FormulaWarnings() As List(Of Long)
        Get
            Return _gllWarn_NoAlternativeWC_FormulaID
        End Get
        Set(ByVal value As List(Of Long))
            _gllWarn_NoAlternativeWC_FormulaID = value
        End Set
    End Property
    Public Property _UnavailableDateWarnings() As List(Of Long)
        Get
            Return _gllWarn_UnavailableDates
        End Get
        Set(ByVal value As List(Of Long))
            _gllWarn_UnavailableDates = value
        End Set
    End Property
    Public Property _WorkCentreFixedCapacityWarnings() As List(Of Long)
        Get
            Return _gllWarn_WCFixedCapacity
        End Get
        Set(ByVal value As List(Of Long))
            _gllWarn_WCFixedCapacity = value
        End Set
    End Property
    Public Property _WorkCentreFixedCapacityCannotFitShift() As List(Of clsPlanningCommon.clsWCShift)
        Get
            Return _gltypWarn_WCFixedCapacityCannotFitShift
        End Get
        Set(ByVal value As List(Of clsPlanningCommon.clsWCShift))
            _gltypWarn_WCFixedCapacityCannotFitShift = value
        End Set
    End Property
    Public Property _PreferredShiftWarnings() As List(Of Long)
        Get
            Return _gllWarn_NoPreferredShift_WCID
        End Get
        Set(ByVal value As List(Of Long))
            _gllWarn_NoPreferredShift_WCID = value
        End Set
    End Property
    ''' <summary>
    ''' One entry per scheduled block. StampCurrentSchedule adds to seven of these lists for each
    ''' new block and to PlannedNewBatchPlanIDs only after a database insert, while
    ''' ProcessBatchWhenCannotBeScheduled's copy of existing plans fills only durations, quantities,
    ''' units, shift starts and start dates, so the lists need not be equal in length.
    ''' </summary>
    Private _gltPlanned_WorkCentre As New List(Of cls_MFG_WorkCentre)
    Private _gltPlanned_Shift As New List(Of cls_Shift)
    Private _gldtPlannedBatchStartDate As New List(Of Date)  'Start date of Batch
    Private _gldtPlannedShiftStartTime As New List(Of Date)  'Start time of Shift
    Private _gldPlannedDuration As New List(Of Decimal)
    Private _gldPlannedQuantity As New List(Of Decimal)
    Private _gllPlannedQtyUOMID As New List(Of Long)
    Private _gllPlannedNewBatchPlanIDs As New List(Of Long)

    ''' <summary>
    ''' Hours and quantity still to schedule; ProcessBatchWhenCannotBeScheduled lowers them to the
    ''' part not covered by completions.
    ''' </summary>
    Private _decTotalDuration As Decimal
    Private _decTotalQTY As Decimal
    ''' <summary>
    ''' Total of CompletedQty from reconciliation in CompletionSchedulesOnly mode; reset to 0 as
    ''' soon as one completion fails to match a plan.
    ''' </summary>
    Private _decTotalCompletedQTY As Decimal
    ''' <summary>
    ''' PrepareForQuantity is set by the caller; InitializeProcessing derives PrepareForDuration
    ''' from it at the card's rate.
    ''' </summary>
    Private _decAllowForTotalDuration As Decimal
    Private _decAllowForTotalQTY As Decimal

    ''' <summary>
    ''' Fallback rate when a procedure's UnitsPerHour is 0: 3000 units then take 2 hours.
    ''' </summary>
    Private _dDefaultUnitsPerHour As Double = 1500
    ''' <summary>
    ''' Rate from the latest GetBatchCardDuration call. ExamineWorkCentre,
    ''' CheckWorkCentreCapacityLimits, ProcessPreparation and FillChosenShiftsWithSelection convert
    ''' between hours and quantity with it, so GetBatchCardDuration must run for the current card
    ''' before them.
    ''' </summary>
    Private _decUsing_UnitsPerHour As Decimal

    ''' <summary>
    ''' CreateBatchPlanHeader fills this, RemoveProcessingSchedules can overwrite it from the rows
    ''' it deletes, and StampCurrentSchedule stamps it onto each plan.
    ''' </summary>
    Private _lBatchPlanHeaderID As Long
    ''' <summary>
    ''' Record-lock type IDs looked up once by InitNewInstance and used by the lock checks and by
    ''' LockDownWorkCentres and UnLockWorkCentres.
    ''' </summary>
    Private _lMasterBatch_RecLockType As Long
    Private _lBatchCard_RecLockType As Long
    Private _lWorkCentreBusyScheduling_RecLockType As Long
    Private _lWorkCentreEdit_RecLockType As Long

    ''' <summary>
    ''' Master batch IDs the caller already holds locked; CheckBatchRecordLocks does not report
    ''' locks on these.
    ''' </summary>
    Private _glLeaveLockedMasterBatchIDs As New List(Of Long)
    Public Property LeaveLocksForMasterBatch() As List(Of Long)
        Get
            Return _glLeaveLockedMasterBatchIDs
        End Get
        Set(ByVal value As List(Of Long))
            _glLeaveLockedMasterBatchIDs = value
        End Set
    End Property
    ''' <summary>
    ''' Batch card IDs the caller already holds locked; CheckBatchRecordLocks does not report locks
    ''' on these.
    ''' </summary>
    Private _glLeaveLockedBatchIDs As New List(Of Long)
    Public Property LeaveLocksForBatchCards() As List(Of Long)
        Get
            Return _glLeaveLockedBatchIDs
        End Get
        Set(ByVal value As List(Of Long))
            _glLeaveLockedBatchIDs = value
        End Set
    End Property
    ''' <summary>
    ''' Distinct work-centre, shift and start triples touched by FillChosenShiftsWithSelection, read
    ''' through ShiftsToTidy.
    ''' </summary>
    Private _glShiftsToTidy As New List(Of clsShiftPlanning.clsShiftToTidy)

    Public ReadOnly Property ShiftsToTidy() As List(Of clsShiftPlanning.clsShiftToTidy)
        Get
            Return _glShiftsToTidy
        End Get
    End Property
    ''' <summary>
    ''' Reads the lock types only, leaving the modes unset, so InitializeProcessing would refuse a
    ''' run made from it until both are assigned.
    ''' </summary>
    Private Sub New(typConnection As IConnectionVars)
        Try
            InitNewInstance(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Sets the type, then the contents; an error in the lock lookups goes to the handler instead
    ''' of being thrown.
    ''' </summary>
    Public Sub New(SetSchedulingContent As eBatchSchedulingContents, SetSchedulingType As eBatchSchedulingType, typConnection As IConnectionVars)
        Try
            InitNewInstance(typConnection)
            ScheduleType = SetSchedulingType
            ScheduleContents = SetSchedulingContent
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Leaves ScheduleContents at its default, so the caller must assign it before any run or
    ''' InitializeProcessing stops.
    ''' </summary>
    Public Sub New(SetSchedulingType As eBatchSchedulingType, typConnection As IConnectionVars)
        Try
            InitNewInstance(typConnection)
            ScheduleType = SetSchedulingType
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Looks up four record-lock type IDs from the RECORD_LOCK_TYPE parameters: the master batch
    ''' and batch card types feed CheckBatchRecordLocks, the other two the work-centre checks and
    ''' locks. An exception leaves the failing field and those after it at 0.
    ''' </summary>
    Private Sub InitNewInstance(typConnection As IConnectionVars)
        Try
            _lMasterBatch_RecLockType = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 155, ReturnTypes.NumField1, False)
            _lBatchCard_RecLockType = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 105, ReturnTypes.NumField1, False)
            _lWorkCentreBusyScheduling_RecLockType = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 177, ReturnTypes.NumField1, False)
            _lWorkCentreEdit_RecLockType = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 95, ReturnTypes.NumField1, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ' Selection Parameter for CALLING PROGRAM
    'The following are SELECTION POINTERS, based on the ScheduleContents and ScheduleType property values
    Public Class MoveBatches
        ''' <summary>
        ''' Running total for one batch card, built by FillChosenShiftsWithSelection from summed
        ''' plan quantities and hours, or from the card's uncompleted quantity.
        ''' </summary>
        Public BatchCardID As Long
        Public QTY As Decimal
        Public Hours As Decimal

    End Class
    ''' <summary>
    ''' InitializeProcessing can fill this from the plan buffer in FirstShiftOnly mode, and
    ''' FillChosenShiftsWithSelection reassigns it for each card it places.
    ''' </summary>
    Public Property BatchCardID() As Long
        Get
            Return _lBatchCardID
        End Get
        Set(ByVal value As Long)
            _lBatchCardID = value
        End Set
    End Property
    Public Property BatchCardPlanID() As Long
        Get
            Return _lBatchCardPlanID
        End Get
        Set(ByVal value As Long)
            _lBatchCardPlanID = value
        End Set
    End Property
    Public Property ToWorkCentreID() As Long
        Get
            Return _lToWorkCentreID
        End Get
        Set(ByVal value As Long)
            _lToWorkCentreID = value
        End Set
    End Property
    Public Property ToShiftID() As Long
        Get
            Return _lToShiftID
        End Get
        Set(ByVal value As Long)
            _lToShiftID = value
        End Set
    End Property
    Public Property TopMostMasterBatchID() As Long
        Get
            Return _lTopMostMasterBatchID
        End Get
        Set(ByVal value As Long)
            _lTopMostMasterBatchID = value
        End Set
    End Property
    Public Property DependencyDepth() As Integer
        Get
            Return _iThisBatchCardDepth
        End Get
        Set(ByVal value As Integer)
            _iThisBatchCardDepth = value
        End Set
    End Property
    Public Property DatePossibleStart() As Nullable(Of Date)
        Get
            Return _dtOnOrAfter
        End Get
        Set(ByVal value As Nullable(Of Date))
            _dtOnOrAfter = value
        End Set
    End Property
    Public Property DateMustBeReady() As Nullable(Of Date)
        Get
            Return _dtReadyBefore
        End Get
        Set(ByVal value As Nullable(Of Date))
            _dtReadyBefore = value
        End Set
    End Property
    Public Property DateShiftCanStart() As Nullable(Of Date)
        Get
            Return _dtShiftCanStartOn
        End Get
        Set(ByVal value As Nullable(Of Date))
            _dtShiftCanStartOn = value
        End Set
    End Property
    Public ReadOnly Property CanceledNoChange() As Boolean
        Get
            Return _bCanceledWithoutChange
        End Get
    End Property
    Public ReadOnly Property ScheduleOfRealProduction() As Boolean
        Get
            Return _bScheduleOfRealProduction
        End Get
    End Property
    Public Property BatchPlanHeaderID() As Long
        Get
            Return _lBatchPlanHeaderID
        End Get
        Set(ByVal value As Long)
            _lBatchPlanHeaderID = value
        End Set
    End Property
    'Buffers
    Public Property CurrentSchedules() As DataView
        Get
            Return _dtvCurrentSchedules
        End Get
        Set(ByVal value As DataView)
            _dtvCurrentSchedules = value
        End Set
    End Property
    'Scheduling Types
    Public Property ScheduleContents() As eBatchSchedulingContents 'This is used to work out the MODE of the scheduler
        Get
            Return _eScheduleContents
        End Get
        Set(ByVal value As eBatchSchedulingContents)
            _eScheduleContents = value
        End Set
    End Property
    Public Property ScheduleType() As eBatchSchedulingType
        Get
            Return _eSchedudeType
        End Get
        Set(ByVal value As eBatchSchedulingType)
            _eSchedudeType = value
        End Set
    End Property
    ''' <summary>
    ''' Tested through IsFlagSet; AnyCurrentItemsDisplaced and FillChosenShiftsWithSelection check
    ''' OverDueAllowed, and the flags are handed on to the batch mover.
    ''' </summary>
    Public Property ScheduleFlags() As eBatchSchedulingFlags
        Get
            Return _eScheduleFlags
        End Get
        Set(ByVal value As eBatchSchedulingFlags)
            _eScheduleFlags = value
        End Set
    End Property
    Public Property GenerateWARNMessages() As Boolean
        Get
            Return _bGenerateWARNMessages
        End Get
        Set(ByVal value As Boolean)
            _bGenerateWARNMessages = value
        End Set
    End Property
    Public Property GenerateINFOMessages() As Boolean
        Get
            Return _bGenerateINFOMessages
        End Get
        Set(ByVal value As Boolean)
            _bGenerateINFOMessages = value
        End Set
    End Property
    ''' <summary>
    ''' Same counter as _iNumberScheduledBlocks; FindBatchCardPlanSchedule sums PlannedQuantity over
    ''' this many entries.
    ''' </summary>
    Public Property PlannedNumberOfBlocks() As Integer
        Get
            Return _iNumberScheduledBlocks
        End Get
        Private Set(ByVal value As Integer)
            _iNumberScheduledBlocks = value
        End Set
    End Property
    ''' <summary>
    ''' The entry points clear this on their own cancellation paths, so a cancel there returns no
    ''' messages.
    ''' </summary>
    Public Property ErrorsEncountered() As ArrayList
        Get
            Return _alErrorMessages
        End Get
        Private Set(ByVal value As ArrayList)
            _alErrorMessages = value
        End Set
    End Property
    Public Property PlannedWorkCentres() As List(Of cls_MFG_WorkCentre)
        Get
            Return _gltPlanned_WorkCentre
        End Get
        Private Set(ByVal value As List(Of cls_MFG_WorkCentre))
            _gltPlanned_WorkCentre = value
        End Set
    End Property
    Public Property PlannedShifts() As List(Of cls_Shift)
        Get
            Return _gltPlanned_Shift
        End Get
        Private Set(ByVal value As List(Of cls_Shift))
            _gltPlanned_Shift = value
        End Set
    End Property
    Public Property BatchTotalDuration() As Decimal
        Get
            Return _decTotalDuration
        End Get
        Private Set(ByVal value As Decimal)
            _decTotalDuration = value
        End Set
    End Property
    Public Property PrepareForDuration() As Decimal
        Get
            Return _decAllowForTotalDuration
        End Get
        Private Set(ByVal value As Decimal)
            _decAllowForTotalDuration = value
        End Set
    End Property
    Public Property BatchTotalQuantity() As Decimal
        Get
            Return _decTotalQTY
        End Get
        Private Set(ByVal value As Decimal)
            _decTotalQTY = value
        End Set
    End Property
    ''' <summary>
    ''' Total quantity to keep contiguous; when larger than BatchTotalQuantity, ProcessPreparation
    ''' looks for a run of shifts able to hold all of it.
    ''' </summary>
    Public Property PrepareForQuantity() As Decimal
        Get
            Return _decAllowForTotalQTY
        End Get
        Set(ByVal value As Decimal)
            _decAllowForTotalQTY = value
        End Set
    End Property
    Public Property PlannedShiftStart() As List(Of Date)  'Start date/time of Shift
        Get
            Return _gldtPlannedShiftStartTime
        End Get
        Set(ByVal value As List(Of Date))
            _gldtPlannedShiftStartTime = value
        End Set
    End Property
    Public Property PlannedStartDates() As List(Of Date) 'Start Date/time of Batch. All batches in Shift have same start date/time
        Get
            Return _gldtPlannedBatchStartDate
        End Get
        Private Set(ByVal value As List(Of Date))
            _gldtPlannedBatchStartDate = value
        End Set
    End Property
    Public Property PlannedDuration() As List(Of Decimal)
        Get
            Return _gldPlannedDuration
        End Get
        Private Set(ByVal value As List(Of Decimal))
            _gldPlannedDuration = value
        End Set
    End Property
    Public Property PlannedQuantity() As List(Of Decimal)
        Get
            Return _gldPlannedQuantity
        End Get
        Private Set(ByVal value As List(Of Decimal))
            _gldPlannedQuantity = value
        End Set
    End Property
    Public Property PlannedQtyUOMID() As List(Of Long)
        Get
            Return _gllPlannedQtyUOMID
        End Get
        Private Set(ByVal value As List(Of Long))
            _gllPlannedQtyUOMID = value
        End Set
    End Property
    Public Property PlannedNewBatchPlanIDs() As List(Of Long)
        Get
            Return _gllPlannedNewBatchPlanIDs
        End Get
        Private Set(ByVal value As List(Of Long))
            _gllPlannedNewBatchPlanIDs = value
        End Set
    End Property
    ''' <summary>
    ''' Creates or updates the plan header for this run. A non-zero ID loads that header; a new
    ''' header takes the current time and user. The ID goes through ExistVALLATRO_BatchPlanHeader before
    ''' the choice, so its value afterwards decides between insert and update. An insert writes the
    ''' new identity back into lBatchPlanHeaderID. DatePossibleStart must have a value.
    ''' </summary>
    Private Function CreateBatchPlanHeader(ByRef lBatchPlanHeaderID As Long, typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim typBatchPlanHeader As New cls_VALLATRO_BatchPlanHeader
            If lBatchPlanHeaderID <> 0 Then
                typBatchPlanHeader = clsBatchPlanHeader.GetVALLATRO_BatchPlanHeader(lBatchPlanHeaderID, typConnection)
            Else
                typBatchPlanHeader.DateScheduleRun = Now
                typBatchPlanHeader.ScheduledByUserID = typConnection.chlHandler.UserID
            End If
            typBatchPlanHeader.BatchCardID = _typBatchCard.ID
            If DateMustBeReady.HasValue Then
                typBatchPlanHeader.UsingDueDate = DateMustBeReady.Value.Date
            End If
            typBatchPlanHeader.UsingStartDate = DatePossibleStart.Value.Date
            typBatchPlanHeader.UsingStartASAP = 0
            typBatchPlanHeader.UsingHaveReadyBy = 0


            clsBatchPlanHeader.ExistVALLATRO_BatchPlanHeader(typBatchPlanHeader, typConnection, lBatchPlanHeaderID)
            If lBatchPlanHeaderID = 0 Then
                bSuccess = clsBatchPlanHeader.InsertVALLATRO_BatchPlanHeader(typBatchPlanHeader, typConnection)
                lBatchPlanHeaderID = typConnection.dbcConnector.Identity
            Else
                typBatchPlanHeader.ID = lBatchPlanHeaderID
                typBatchPlanHeader.UpdatedByUserID = typConnection.chlHandler.UserID
                typBatchPlanHeader.DateScheduleUpdated = Now
                bSuccess = clsBatchPlanHeader.UpdateVALLATRO_BatchPlanHeader(typBatchPlanHeader, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Handles a card that clsPlanningCommon.CanBatchCardBeScheduled rejects. With
    ''' bUnavailableDateEncountered it replays recorded completions as actual-time blocks and
    ''' returns True only when they cover the full quantity; otherwise it copies the card's existing
    ''' plans, or one block of the totals, into the Planned lists and returns True. When the card
    ''' can be scheduled, or the mode is FirstShiftOnly, it returns False, the Boolean default,
    ''' telling callers to search for time. decActualCompletedQTY returns the summed ActualQty
    ''' replayed.
    ''' </summary>
    Private Function ProcessBatchWhenCannotBeScheduled(bLeaveSchedulingDates As Boolean, typConnection As IConnectionVars, Optional ByRef decActualCompletedQTY As Decimal = 0) As Boolean
        Dim bUnavailableDateEncountered As Boolean
        Dim dtActualBatchEndDate As DateTime

        Try
            ' Reset before the early exit so callers see 0 whenever nothing is replayed.
            decActualCompletedQTY = 0

            If ScheduleContents = eBatchSchedulingContents.FirstShiftOnly Then Exit Try

            Dim bCanSchedule As Boolean = clsPlanningCommon.CanBatchCardBeScheduled(_typBatchCard, typConnection, bUnavailableDateEncountered)

            If bCanSchedule = False Then  'BatchCard Cannot be scheduled
                If bUnavailableDateEncountered Then 'Only Possible to enter this event if HAS BEEN COMPLETED, OR BARRED)
                    Dim dsCompletions As DataSet
                    Dim decQTYLocal As Decimal
                    If ScheduleContents = eBatchSchedulingContents.FirstShiftOnly Then
                        dsCompletions = GetBatchCardCompletions(BatchCardID, typConnection)
                        decQTYLocal = BatchTotalQuantity
                    Else
                        dsCompletions = GetBatchCardCompletions(BatchCardID, typConnection)
                        decQTYLocal = _typBatchCard.Quantity
                    End If

                    ' Rows are walked in DataSet order and each subtracts its ActualQty from the
                    ' outstanding quantity, stopping once that reaches 0. Example: quantity 1000
                    ' with rows of 600 and 500 stamps both and ends at -100, while
                    ' decActualCompletedQTY reports 1100.
                    Dim llCompletions As List(Of DataRow) = dsCompletions.Tables(0).AsEnumerable.ToList
                    For Each rowThisShift As DataRow In llCompletions
                        Dim dReviseDuration As Double
                        Dim decActualQTY As Decimal = rowThisShift.Item("ActualQty")
                        decActualCompletedQTY = decActualCompletedQTY + decActualQTY
                        ' The row's ShiftID must be a key of _Buffer_Shifts, which
                        ' InitializeProcessing loads; the clone then receives the actual start and
                        ' finish times of that shift.
                        Dim typShift As cls_Shift = _Buffer_Shifts(rowThisShift.Item("ShiftID")).Clone
                        If llCompletions.IndexOf(rowThisShift) = llCompletions.Count - 1 Then
                            dReviseDuration = GetBatchCardDuration(decActualQTY, typConnection)
                        Else
                            dReviseDuration = GetBatchCardDuration(decActualQTY, typConnection)
                        End If
                        ' A shift with AutoScheduleMinutes caps the replayed duration: 480 minutes
                        ' limits a 10-hour replay to 8 hours.
                        If typShift.AutoScheduleMinutes > 0 Then
                            dReviseDuration = Math.Min(typShift.AutoScheduleMinutes / 60, dReviseDuration)
                        End If
                        ' Rows with no ActualQty stamp nothing and leave the outstanding quantity
                        ' unchanged.
                        If decActualQTY > 0 Then
                            clsShift.SetShiftActualStartFinishTimes(typShift, rowThisShift.Item("MinShiftStartDate"), typConnection)
                            ' Stamped with bNotPlanned_ActualTimesUsed True, so the view row gets
                            ' ID -1 and a later completion for the same shift, work centre, card
                            ' and shift date merges into it rather than adding a block.
                            StampCurrentSchedule(rowThisShift.Item("WorkCentreID"), rowThisShift.Item("MinShiftStartDate"), dReviseDuration, typShift, typShift.StartTime, decActualQTY, typConnection, True)
                            ' Each stamped row overwrites this, so the last one's
                            ' MaxShiftStartDate becomes the earliest start for any remainder.
                            dtActualBatchEndDate = rowThisShift.Item("MaxShiftStartDate")
                        End If
                        decQTYLocal = decQTYLocal - decActualQTY
                        If decQTYLocal <= 0 Then Exit For
                    Next
                    ' Completions fell short: the remainder becomes the new total with its own
                    ' duration, for example 1000 with 600 completed leaves 400, about 0.27 hours
                    ' at 1500 Uph. Unless bLeaveSchedulingDates is set, the search restarts from
                    ' the last completion's shift date, and False tells the caller to schedule the
                    ' remainder.
                    If decQTYLocal > 0 Then
                        BatchTotalQuantity = decQTYLocal
                        BatchTotalDuration = GetBatchCardDuration(decQTYLocal, typConnection)
                        If Not bLeaveSchedulingDates Then
                            DatePossibleStart = dtActualBatchEndDate
                            DateShiftCanStart = dtActualBatchEndDate
                        End If
                        Return False
                    End If
                    _bScheduleOfRealProduction = True
                    Return True
                Else   'not historic or completed

                    If ScheduleContents = eBatchSchedulingContents.FirstShiftOnly Then
                        PlannedDuration.Add(_typBatchCardPlan.DurationHours)
                        PlannedQuantity.Add(_typBatchCardPlan.Quantity)
                        PlannedQtyUOMID.Add(_typBatchCardPlan.UOMID)
                        PlannedShiftStart.Add(_typBatchCardPlan.ShiftStartDate)
                    Else
                        ' Copies every view row of this card into the Planned lists as one block
                        ' each; PlannedShifts and PlannedWorkCentres are not filled on this path.
                        Dim typBCPThis As New cls_VALLATRO_BatchCardPlan

                        _dtvCurrentSchedules.RowFilter = " BatchCardID = " & _typBatchCard.ID
                        If _dtvCurrentSchedules.Count > 0 Then
                            For Each drwThis As DataRowView In _dtvCurrentSchedules
                                typBCPThis = clsBatchCardPlan.Populate_VALLATRO_BatchCardPlan(drwThis, typConnection)
                                PlannedDuration.Add(typBCPThis.DurationHours)
                                PlannedQuantity.Add(typBCPThis.Quantity)
                                PlannedQtyUOMID.Add(typBCPThis.UOMID)
                                PlannedShiftStart.Add(typBCPThis.ShiftStartDate)
                                PlannedStartDates.Add(typBCPThis.BatchDateTime)
                                _iNumberScheduledBlocks += 1
                            Next
                        Else
                            ' No rows in the view: one block of the whole remaining duration and
                            ' quantity at DatePossibleStart.
                            PlannedDuration.Add(BatchTotalDuration)
                            PlannedQuantity.Add(BatchTotalQuantity)
                            PlannedQtyUOMID.Add(_typBatchCard.UOMID)
                            PlannedShiftStart.Add(DatePossibleStart)
                            PlannedStartDates.Add(DatePossibleStart)
                            _iNumberScheduledBlocks += 1
                        End If
                        _dtvCurrentSchedules.RowFilter = ""
                    End If
                    Return True

                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Places the card, or each card found in the plan buffer (failing that, in the batch card
    ''' buffer), into the shift named by ToShiftID at DatePossibleStart and onward on the default
    ''' work centre, then moves stored plans it overlaps to after the new blocks.
    ''' _Buffer_BatchCardPlan must be set and ToShiftID must be in _Buffer_Shifts.
    ''' decBatchCardCompletedQTY returns the reconciled total in CompletionSchedulesOnly mode.
    ''' </summary>
    Public Function ForceBatchSchedule(typConnection As IConnectionVars, Optional ByRef decBatchCardCompletedQTY As Decimal = 0) As Boolean
        Dim bSuccess As Boolean = False
        Dim bLocksEstablished As Boolean
        Dim dtFirstDate As Date
        Dim dtLastDate As Date
        Try
            Dim bPastCanNotBeScheduled As Boolean = False

            bSuccess = InitializeProcessing(typConnection)

            If bSuccess = False Then Exit Try

            ' Reconciliation-only mode ends here; InitializeProcessing's result already says
            ' whether every completion matched a plan.
            If ScheduleContents = eBatchSchedulingContents.CompletionSchedulesOnly Then
                decBatchCardCompletedQTY = _decTotalCompletedQTY
                Exit Try
            End If
            ' Not forced, so a view InitializeProcessing already loaded is kept with any rows it
            ' holds.
            LoadBufferCurrentSchedules(typConnection, False)

            ' True means completions cover the card or it cannot be rescheduled, and existing
            ' plans were echoed into the Planned lists; no placement follows.
            If ProcessBatchWhenCannotBeScheduled(False, typConnection) Then
                bSuccess = True
                bPastCanNotBeScheduled = True

            End If
            If ScheduleContents = eBatchSchedulingContents.CompletionSchedulesOnly Then bPastCanNotBeScheduled = True
            If bPastCanNotBeScheduled Then
                bSuccess = True
            Else
                ' FirstShiftOnly removes only the single plan and clears the Planned lists; other
                ' modes delete every plan of the card. TopMostMasterBatchID, DependencyDepth and
                ' BatchPlanHeaderID are properties passed ByRef, so VB writes back whatever the
                ' removal read from the deleted rows.
                If ScheduleContents = eBatchSchedulingContents.FirstShiftOnly Then
                    bSuccess = RemoveProcessingSchedules(False, True, typConnection, TopMostMasterBatchID, DependencyDepth, BatchPlanHeaderID)
                Else
                    bSuccess = RemoveProcessingSchedules(True, False, typConnection, TopMostMasterBatchID, DependencyDepth, BatchPlanHeaderID)
                End If
                If bSuccess = False Then
                    _bCanceledWithoutChange = True
                    ErrorsEncountered.Clear()
                    Exit Try
                End If

                ' dtFirstDate comes back as DatePossibleStart, or later in the same shift when
                ' other work already uses part of it; it is the placement start and the lower
                ' bound of the displacement check, while dtLastDate returns the end of the last
                ' placed block.
                DetermineExactStartingTime(dtFirstDate, typConnection)
                FillChosenShiftsWithSelection(dtFirstDate, dtLastDate, typConnection)
                AnyCurrentItemsDisplaced(dtFirstDate, dtLastDate, typConnection)
            End If

            ' Write-back happens only with file buffers; NoWrite and FirstShiftOnly runs leave the
            ' view unsaved, readable through CurrentSchedules.
            If ScheduleContents = eBatchSchedulingContents.CompletionSchedulesOnly OrElse
               (ScheduleContents <> eBatchSchedulingContents.NoWrite And ScheduleContents <> eBatchSchedulingContents.FirstShiftOnly) Then
                If _bUseFileWriteBuffers Then
                    clsPlanningCommon.WriteOutBufferCurrentSchedules(_dtvCurrentSchedules, typConnection, PlannedNewBatchPlanIDs, BatchCardPlanID, False)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            If bLocksEstablished Then
                UnLockWorkCentres(typConnection) 'And UnLock the Work Centres
            End If

        End Try

        Return bSuccess
    End Function
    ''' <summary>
    ''' Searches for time for the card from DatePossibleStart, splitting it across shifts and, when
    ''' allowed, other work centres. Existing plans are removed first, work centres are locked in
    ''' the writing modes, and a search that fails for lack of contiguous time is retried from the
    ''' next shift until it succeeds or reaches DateMustBeReady. Locks taken here are released in
    ''' Finally, also after an exception.
    ''' </summary>
    Public Function FindBatchSchedule(typConnection As IConnectionVars, Optional ByRef decBatchCardCompletedQTY As Decimal = 0) As Boolean
        Dim bSuccess As Boolean = False
        Dim bLeftOperationLocked As Boolean
        Dim bStartDateOK As Boolean

        Try
            Dim bPastCanNotBeScheduled As Boolean = False
            bSuccess = InitializeProcessing(typConnection)

            If bSuccess = False Then Exit Try

            If ScheduleContents = eBatchSchedulingContents.CompletionSchedulesOnly Then
                decBatchCardCompletedQTY = _decTotalCompletedQTY
                Exit Try
            End If
            LoadBufferCurrentSchedules(typConnection, False)

            If ProcessBatchWhenCannotBeScheduled(False, typConnection) Then
                bSuccess = True
                bPastCanNotBeScheduled = True

            End If
            If ScheduleContents = eBatchSchedulingContents.CompletionSchedulesOnly Then bPastCanNotBeScheduled = True
            If bPastCanNotBeScheduled = False Then
                ' Preparation may move DatePossibleStart and DateShiftCanStart to the first shift
                ' of a run able to hold PrepareForQuantity; a failure is only logged and the
                ' search starts from the unchanged dates.
                If ProcessPreparation(typConnection) = False Then
                    clsCommonFunctions.DebugWriteline("Failed to Prepare FULL QTY of Product (all batches of Product)")
                End If
            End If

            If bPastCanNotBeScheduled Then
                bSuccess = True
            Else
                ' NoWrite skips removal, locking and the plan header, so the search below treats
                ' the card's stored plans as time already taken.
                If ScheduleContents <> eBatchSchedulingContents.NoWrite Then
                    Select Case ScheduleContents
                        Case eBatchSchedulingContents.FirstShiftOnly
                            bSuccess = RemoveProcessingSchedules(False, True, typConnection, TopMostMasterBatchID, DependencyDepth, BatchPlanHeaderID)
                        Case Else
                            bSuccess = RemoveProcessingSchedules(True, False, typConnection, TopMostMasterBatchID, DependencyDepth, BatchPlanHeaderID)
                    End Select
                    If bSuccess = False Then
                        _bCanceledWithoutChange = True
                        ErrorsEncountered.Clear()
                        Exit Try
                    End If
                    ' Locks are taken only in writing modes that may touch several work centres;
                    ' bLeftOperationLocked also decides whether Finally unlocks.
                    Select Case ScheduleContents
                        Case eBatchSchedulingContents.NoWrite, eBatchSchedulingContents.SingleWCOnly, eBatchSchedulingContents.FirstShiftOnly
                            'Don't Lock anything in this case
                        Case Else
                            bLeftOperationLocked = LockDownWorkCentres(typConnection) 'Make sure there is no other scheduling activity in this personal ACT
                            If bLeftOperationLocked = False Then
                                _bCanceledWithoutChange = True
                                ErrorsEncountered.Clear()
                                Exit Try
                            End If
                            ' The header is created or updated only once the lock is held;
                            ' BatchPlanHeaderID is passed ByRef, so a new identity is stored back
                            ' on the property and stamped onto every plan.
                            bSuccess = CreateBatchPlanHeader(BatchPlanHeaderID, typConnection)
                            If bSuccess = False Then
                                Exit Try
                            End If
                    End Select
                End If
                ' Retry loop: a failed attempt first removes the blocks it stamped and re-echoes
                ' completions with the dates kept. Only a failure flagged as non-contiguous
                ' retries, from the next later preferred shift of the default work centre, and the
                ' loop ends once that start is not before DateMustBeReady; without a deadline it
                ' repeats until success or an unflagged failure.
                Do
                    bSuccess = FindBatchCardPlanSchedule(bStartDateOK, typConnection)
                    If bSuccess = False Then
                        ' Deletes by card except in FirstShiftOnly and NoWrite, and clears the
                        ' Planned lists unless FirstShiftOnly; no ByRef properties are passed, so
                        ' header, master batch and depth keep their values.
                        RemoveProcessingSchedules(ScheduleContents <> eBatchSchedulingContents.FirstShiftOnly And ScheduleContents <> eBatchSchedulingContents.NoWrite, False = (ScheduleContents = eBatchSchedulingContents.FirstShiftOnly), typConnection)
                        ProcessBatchWhenCannotBeScheduled(True, typConnection)
                        If bStartDateOK Then
                            Dim dtNextStart As Date = DatePossibleStart.Value
                            FindNextAvailableShift(dtNextStart, _typDefFMWorkCentre._WorkCentre, typConnection, , False, True)
                            DatePossibleStart = dtNextStart
                            DateShiftCanStart = dtNextStart
                            If DateMustBeReady Is Nothing = False Then
                                If DatePossibleStart < DateMustBeReady Then
                                Else
                                    Exit Do
                                End If
                            End If
                        Else
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                Loop
                If bSuccess = False Then Exit Try

                ' Master batch and batch card links are refreshed only in the modes that wrote
                ' plans.
                Select Case ScheduleContents
                    Case eBatchSchedulingContents.NoWrite, eBatchSchedulingContents.SingleWCOnly, eBatchSchedulingContents.FirstShiftOnly
                    Case Else
                        If bSuccess Then FixLinksToBatchAndMasterBatches(typConnection)
                End Select
            End If

            ' With file buffers only these three modes write the view back here; other modes leave
            ' it in memory, readable through CurrentSchedules.
            Select Case ScheduleContents
                Case eBatchSchedulingContents.SingleWCOnly, eBatchSchedulingContents.SingleShiftOnly, eBatchSchedulingContents.CompletionSchedulesOnly
                    If _bUseFileWriteBuffers Then
                        clsPlanningCommon.WriteOutBufferCurrentSchedules(_dtvCurrentSchedules, typConnection, PlannedNewBatchPlanIDs, BatchCardPlanID, False)
                    End If
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            If bLeftOperationLocked Then
                UnLockWorkCentres(typConnection) 'And UnLock the Work Centres
            End If

        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Replays the card's recorded completions as actual-time blocks without searching for new
    ''' time. bWriteOutCompletionSchedules asks for the view to be written back, which happens only
    ''' when completions cover the whole quantity. The aligning flag is cleared in Finally so later
    ''' runs on the instance get the normal checks.
    ''' </summary>
    Public Function AlignRealSchedule(ByRef decActualCompletedQTY As Decimal, bWriteOutCompletionSchedules As Boolean, typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try
            _bAligningRealSchedule = True 'For the purposes of InitializeProcessing

            bSuccess = InitializeProcessing(typConnection)

            If bSuccess = False Then Exit Try
            bSuccess = LoadBufferCurrentSchedules(typConnection, False)
            If bSuccess = False Then Exit Try
            ' False from the replay means quantity is left to schedule, not a failure, so it only
            ' keeps the completion schedules from being written out.
            If ProcessBatchWhenCannotBeScheduled(True, typConnection, decActualCompletedQTY) And bWriteOutCompletionSchedules Then
                bSuccess = clsPlanningCommon.WriteOutBufferCurrentSchedules(_dtvCurrentSchedules, typConnection, PlannedNewBatchPlanIDs, BatchCardPlanID, False)
            End If

            _bAligningRealSchedule = False 'Finished running InitializeProcessing for aligning

            Return bSuccess

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Exit Try
        Finally
            _bAligningRealSchedule = False
        End Try

        Return bSuccess
    End Function
    ''' <summary>
    ''' Runs five clsBatchCardPlan updates in a fixed order: batch cards, their work centres, master
    ''' batches, top-level master batches, then estimated due dates. Each receives 0 where
    ''' FindBatchCardPlanSchedule passes this card's ID.
    ''' </summary>
    Private Sub FixLinksToBatchAndMasterBatches(typConnection As IConnectionVars)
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
    ''' Returns True when no candidate work centre holds either the busy-scheduling or the edit
    ''' lock. Each distinct work centre is checked once per lock type, every hit is gathered into
    ''' one message, and that message is shown only when bShowMessageIfLocked is set.
    ''' </summary>
    Private Function CheckWorkCentreRecordLocks(bShowMessageIfLocked As Boolean, typConnection As IConnectionVars) As Boolean

        Dim bLocked As Boolean = False
        Try
            Dim sUserName As String = ""
            Dim sFullName As String = ""
            Dim sbmsMessage As New Text.StringBuilder("")
            'Test if the Work Centre for the Batch Card records are being worked on elsewhere
            '((Check they have not become locked since the Schedule was drawn in the Grid
            ' rather than when this routine is finished)
            Dim glDone As New List(Of Long)


            For Each ftcThis As cls_VALLATRO_FMWorkCentre In _glFMWorkCentres
                If glDone.Contains(ftcThis.WorkCentreID) = False Then
                    glDone.Add(ftcThis.WorkCentreID)
                    If clsRecordLock.CheckLock(_lWorkCentreBusyScheduling_RecLockType, ftcThis.WorkCentreID, False, typConnection, sUserName, sFullName, 0) Then
                        sbmsMessage.Append(typConnection.chlHandler.GetMLMessage("clsPlanMoveScheduledItems_13", {sFullName, sUserName}) & vbNewLine)
                        bLocked = True
                    End If
                End If
            Next
            ' Cleared so the edit-lock pass checks every work centre again.
            glDone.Clear()
            For Each ftcThis As cls_VALLATRO_FMWorkCentre In _glFMWorkCentres
                If glDone.Contains(ftcThis.WorkCentreID) = False Then
                    glDone.Add(ftcThis.WorkCentreID)
                    If clsRecordLock.CheckLock(_lWorkCentreEdit_RecLockType, ftcThis.WorkCentreID, False, typConnection, sUserName, sFullName, 0) Then
                        sbmsMessage.Append(typConnection.chlHandler.GetMLMessage("clsPlanMoveScheduledItems_14", {sFullName, sUserName}) & vbNewLine)
                        bLocked = True
                    End If
                End If
            Next
            If bLocked And bShowMessageIfLocked Then
                typConnection.chlHandler.Msg_Handler(sbmsMessage.ToString, MsgBoxStyle.Exclamation, System.Windows.Forms.DialogResult.None)

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bLocked = False
    End Function
    ''' <summary>
    ''' Takes the busy-scheduling lock on each distinct candidate work centre, passing its code
    ''' along. Returns True once at least one centre was passed to LockRecord, so an empty list
    ''' gives False and FindBatchSchedule cancels.
    ''' </summary>
    Private Function LockDownWorkCentres(typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim lDone As New List(Of Long)
            For Each ftcThis As cls_VALLATRO_FMWorkCentre In _glFMWorkCentres
                If lDone.Contains(ftcThis.WorkCentreID) = False Then
                    clsRecordLock.LockRecord(_lWorkCentreBusyScheduling_RecLockType, ftcThis.WorkCentreID, typConnection, ftcThis._WorkCentre.Code)
                    lDone.Add(ftcThis.WorkCentreID)
                    bSuccess = True
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Releases the busy-scheduling lock for each entry, repeats included; the result is that of
    ''' the last call, False for an empty list.
    ''' </summary>
    Private Function UnLockWorkCentres(typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try
            For Each ftcThis As cls_VALLATRO_FMWorkCentre In _glFMWorkCentres
                bSuccess = clsRecordLock.UnLockRecord(_lWorkCentreBusyScheduling_RecLockType, ftcThis.WorkCentreID, typConnection)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Returns False, after showing one message listing every lock found, when the card or its
    ''' master batch is locked elsewhere; IDs the caller says it already holds are not checked.
    ''' </summary>
    Private Function CheckBatchRecordLocks(typConnection As IConnectionVars) As Boolean
        Dim bNoLocks As Boolean = True
        Try
            'Test if the Not Scheduled records are being worked on elsewhere
            'Check if the actual BatchCard is in use elsewhere
            Dim sUserName As String = ""
            Dim sFullName As String = ""
            Dim sbmsMessage As New Text.StringBuilder("")
            Dim alMasterBatchCardIDs As New ArrayList
            If _glLeaveLockedBatchIDs.Contains(_typBatchCard.ID) = False Then
                If clsRecordLock.CheckLock(_lBatchCard_RecLockType, _typBatchCard.ID, False, typConnection, sFullName, sUserName, 0) Then
                    sbmsMessage.Append(typConnection.chlHandler.GetMLMessage("clsPlanMoveScheduledItems_2", {sUserName, sFullName}) & vbNewLine)
                    bNoLocks = False
                End If
            End If

            'Check the Master Batch and Master Batch of Master is being used elsewhere
            If alMasterBatchCardIDs.Contains(_typBatchCard.MasterBatchID) = False Then
                alMasterBatchCardIDs.Add(_typBatchCard.MasterBatchID)
            End If
            For iCount As Integer = 0 To alMasterBatchCardIDs.Count - 1
                If _glLeaveLockedMasterBatchIDs.Contains(alMasterBatchCardIDs(iCount)) = False Then
                    If clsRecordLock.CheckLock(_lMasterBatch_RecLockType, alMasterBatchCardIDs(iCount), False, typConnection, sFullName, sUserName, 0) Then
                        sbmsMessage.Append(typConnection.chlHandler.GetMLMessage("clsPlanMoveScheduledItems_1", {sUserName, sFullName}) & vbNewLine)
                        bNoLocks = False
                    End If
                End If

            Next iCount

            If bNoLocks = False Then   'important to report all items locked NOT JUST the first one
                typConnection.chlHandler.Msg_Handler(sbmsMessage.ToString, MsgBoxStyle.Exclamation, System.Windows.Forms.DialogResult.None)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bNoLocks
    End Function
    ''' <summary>
    ''' Validates the mode and selection, loads everything a run needs into fields, and clears old
    ''' plans. Returns True when ready, and False with an ERROR message, or with
    ''' _bCanceledWithoutChange set when a lock or the user stopped it. In CompletionSchedulesOnly
    ''' it only reconciles completions against plans and returns that outcome.
    ''' </summary>
    Private Function InitializeProcessing(typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Dim bAppliedToMirror As Boolean
        Try
            If ScheduleContents = eBatchSchedulingContents.NotSet Then
                _alErrorMessages.Add("ERROR: Schedule Contents undefined" & vbNewLine)
                Exit Try
            End If
            If ScheduleType = eBatchSchedulingType.Not_Set Then
                _alErrorMessages.Add("ERROR: Scheduling Type Undefined" & vbNewLine)
                Exit Try
            End If

            ' A first-shift request may give only a plan ID; the card ID is then read from the
            ' buffered plan.
            If ScheduleContents = eBatchSchedulingContents.FirstShiftOnly Then
                If BatchCardID = 0 And BatchCardPlanID > 0 And _Buffer_BatchCardPlan IsNot Nothing Then
                    If _Buffer_BatchCardPlan.ContainsKey(BatchCardPlanID) Then
                        BatchCardID = _Buffer_BatchCardPlan(BatchCardPlanID).BatchCardID
                    End If
                End If
            End If

            If BatchCardID = 0 Then
                _alErrorMessages.Add("ERROR: Batch Card ID is zero" & vbNewLine)
                Exit Try
            End If

            ' Loaded before the FirstShiftOnly and reconciliation steps because both read the
            ' card.
            _typBatchCard = clsPlanningCommon.GetBatchCardFromBuffer(BatchCardID, _sdBuffer_BatchCard, typConnection, True)

            If ScheduleContents = eBatchSchedulingContents.FirstShiftOnly And _bAligningRealSchedule = False Then
                If BatchCardPlanID = 0 Then
                    _alErrorMessages.Add("ERROR: Batch Card Plan ID is zero" & vbNewLine)
                    Exit Try
                Else
                    ' With a buffer present the plan must be in it; a missing key throws
                    ' KeyNotFoundException, which the handler reports and the run returns False.
                    If _sdBuffer_BatchCardPlan IsNot Nothing Then
                        _typBatchCardPlan = _sdBuffer_BatchCardPlan(BatchCardPlanID)
                    Else
                        _typBatchCardPlan = clsBatchCardPlan.GetVALLATRO_BatchCardPlan(BatchCardPlanID, typConnection)
                    End If
                End If
            End If
            ' Reconciliation: each completion row must pair with a plan on the card's default work
            ' centre with the same shift and shift start date and a quantity at least the
            ' completed one. Example: completions of 400 and 300 in two shifts holding plans of
            ' 500 and 300 pass with 700 in total; an unmatched row resets the total to 0 and
            ' returns False.
            If ScheduleContents = eBatchSchedulingContents.CompletionSchedulesOnly And _bAligningRealSchedule = False Then
                Dim bAllComplete As Boolean = True
                _typBatchCard = clsPlanningCommon.GetBatchCardFromBuffer(BatchCardID, _sdBuffer_BatchCard, typConnection, True)
                Dim ds As DataSet = GetBatchCardCompletions(BatchCardID, typConnection).Copy()
                Dim llPlans As List(Of cls_VALLATRO_BatchCardPlan) = clsBatchCardPlan.GetVALLATRO_BatchCardPlans(BatchCardID, typConnection)
                Dim llData As List(Of DataRow) = ds.Tables(0).AsEnumerable.ToList
                _decTotalCompletedQTY = 0
                For Each rowThis As DataRow In llData 'Going through completions 
                    Dim bFound As Boolean = False
                    clsCommonFunctions.DebugWriteline("Reconciling date: " & rowThis("MinShiftStartDate").ToString)
                    _decTotalCompletedQTY += rowThis("CompletedQty")
                    For Each bcpThis As cls_VALLATRO_BatchCardPlan In llPlans 'Going through plans to find item to match the completion
                        If bcpThis.WorkCentreID = _typBatchCard.FMWorkCentre.WorkCentreID AndAlso
                            bcpThis.ShiftID = rowThis("ShiftID") AndAlso
                            bcpThis.BatchCardID = _typBatchCard.ID AndAlso
                            bcpThis.Quantity >= rowThis("CompletedQty") AndAlso
                            bcpThis.ShiftStartDate = rowThis("MinShiftStartDate") Then
                            bFound = True
                            ' This lowers the value in a copy of the cached completions DataSet.
                            ' Later reads of this card's completions in the same buffer see the
                            ' recorded figure.
                            rowThis("CompletedQty") -= bcpThis.Quantity
                            Exit For
                        End If
                    Next
                    If bFound = False Then  'Reconciliation failed
                        bAllComplete = False
                        _decTotalCompletedQTY = 0
                        Exit For
                    End If
                Next
                If bAllComplete Then bSuccess = True
                Exit Try
            End If
            If ScheduleContents = eBatchSchedulingContents.FirstShiftOnly Then
                If clsPlanningCommon.CanStatusAllowScheduling(_typBatchCardPlan, typConnection, bAppliedToMirror) = False Then
                    ' The status is looked up in BATCH_CARD_STATUS only to name it in the message;
                    ' the run continues after the WARN.
                    Dim sStatusID As String = typConnection.prmParameters.GetParamID("BATCH_CARD_STATUS", SearchParam_Types.ID, _typBatchCard.StatusID, SearchParam_SortByTypes.ID)
                    If bAppliedToMirror Then
                        _alErrorMessages.Add(String.Format("WARN: Batch Code {0} status {1} - Schedule will mirror real Production times", _typBatchCard.BatchNumber, sStatusID) & vbNewLine)
                    Else
                        _alErrorMessages.Add(String.Format("WARN: Batch Code {0} schedule cannot be changed due to Status of {1} or it is already in production", _typBatchCard.BatchNumber, sStatusID) & vbNewLine)
                    End If
                    bSuccess = True
                End If

            Else
                If clsPlanningCommon.CanStatusAllowScheduling(_typBatchCard, typConnection, bAppliedToMirror) = False Then
                    Dim sStatusID As String = typConnection.prmParameters.GetParamID("BATCH_CARD_STATUS", SearchParam_Types.ID, _typBatchCard.StatusID, SearchParam_SortByTypes.ID)
                    If bAppliedToMirror Then
                        _alErrorMessages.Add(String.Format("WARN: Batch Card {0} status {1} - Schedule will mirror real Production times", _typBatchCard.BatchNumber, sStatusID) & vbNewLine)
                    Else
                        _alErrorMessages.Add(String.Format("WARN: Batch Card {0} schedule cannot be changed due to Status of {1} ", _typBatchCard.BatchNumber, sStatusID) & vbNewLine)
                    End If
                    bSuccess = True
                End If
            End If


            ' Date rules apply except when aligning: a start is required, and a deadline must be
            ' strictly later, so equal values are rejected.
            If _bAligningRealSchedule = False Then
                If DatePossibleStart Is Nothing Then
                    _alErrorMessages.Add(String.Format("ERROR: Batch Code {0}, No Possible Start date set", _typBatchCard.BatchNumber) & vbNewLine)
                    Exit Try
                End If
                'Does this DateMustBeReady happen BEFORE the Possible Start Date
                If DateMustBeReady Is Nothing = False AndAlso
                        DateMustBeReady <= DatePossibleStart Then
                    _alErrorMessages.Add(String.Format("ERROR: Batch Code {0}, Start date set after/same as End Date. Start {1:D} End {2:D}", _typBatchCard.BatchNumber, DatePossibleStart, DateMustBeReady) & vbNewLine)
                    bSuccess = False
                    Exit Try
                End If
            End If

            ' FirstShiftOnly works on the one plan's quantity; other modes on the whole card
            ' quantity.
            If ScheduleContents = eBatchSchedulingContents.FirstShiftOnly Then
                BatchTotalQuantity = _typBatchCardPlan.Quantity
            Else
                BatchTotalQuantity = _typBatchCard.FormulaQty

                BatchTotalQuantity = _typBatchCard.Quantity

            End If

            'Get all schedules related to this Batch Card ID that are NOT locked 
            If ScheduleContents <> eBatchSchedulingContents.NoWrite Or _bAligningRealSchedule Then
                ' Prompting happens only for whole-card runs outside alignment. FirstShiftOnly
                ' deletes its single plan, or every buffered plan for MasterBatchSchedule, without
                ' asking; NoWrite removes nothing unless aligning.
                Dim bFirstShiftOnly As Boolean = ScheduleContents = eBatchSchedulingContents.FirstShiftOnly
                Dim bPromptUserOnlyIfExist As Boolean = bFirstShiftOnly = False And _bAligningRealSchedule = False
                If RemoveSchedules(bPromptUserOnlyIfExist, bFirstShiftOnly = False, TopMostMasterBatchID, typConnection) = False Then
                    _bCanceledWithoutChange = True
                    Exit Try
                End If
            End If

            _typProcedure = clsPlanningCommon.GetProcedureFromBuffer(_typBatchCard.ProcedureID, _sdBuffer_Procedure, typConnection, True)
            If _typBatchCard.ProcedureID = 0 Then
                _alErrorMessages.Add(String.Format("ERROR: Batch Code {0}, No Procedure set for this Batch ID {1}", _typBatchCard.BatchNumber, BatchCardID) & vbNewLine)
                Exit Try
            End If
            ' Loaded once per buffer; the filter keeps only rows of the Unavailable type.
            If _Buffer_UnavailableDates Is Nothing Then
                Dim sFromThisDate As String = " WHERE TypeId = " & clsUnavailableDates.eUnavailableDateTypes.Unavailable

                _sdBuffer_UnavailableDates = clsUnavailableDates.Get_AllUnavailableDates(typConnection, sFromThisDate)
            End If
            ' FirstShiftOnly still calls GetBatchCardDuration for the full card quantity so the
            ' rate and its warning are set, then takes the plan's own DurationHours.
            If ScheduleContents = eBatchSchedulingContents.FirstShiftOnly Then
                BatchTotalDuration = GetBatchCardDuration(_typBatchCard.Quantity, typConnection)

                BatchTotalDuration = _typBatchCardPlan.DurationHours
            Else
                BatchTotalDuration = GetBatchCardDuration(_typBatchCard.Quantity, typConnection)
            End If

            ' 6000 units to prepare at 1500 Uph give 4 hours; a PrepareForQuantity of 0 gives 0.
            PrepareForDuration = GetBatchCardDuration(PrepareForQuantity, typConnection)

            ' A single candidate for first-shift work or when the caller names the target work
            ' centre, looked up by the card's formula and that target ID.
            If ScheduleContents = eBatchSchedulingContents.FirstShiftOnly Or ToWorkCentreID > 0 Then

                _glFMWorkCentres = New List(Of cls_VALLATRO_FMWorkCentre)

                _glFMWorkCentres.Add(clsFMWorkCentre.GetVALLATRO_FMWorkCentre(_typBatchCard.FormulaID, ToWorkCentreID, typConnection, True))
            Else
                'GET list of ALL Work Centres that can be used by this FORMULA ID
                If _Buffer_FMWorkCentres IsNot Nothing Then
                    ' The buffer's list for this formula is used as is, including any repeated
                    ' work centres.
                    _glFMWorkCentres = _Buffer_FMWorkCentres(_typBatchCard.FormulaID)
                Else
                    _glFMWorkCentres = clsFMWorkCentre.GetAllFMWorkCentres(_typBatchCard.FormulaID, typConnection, True)
                End If
            End If
            Select Case ScheduleContents
                Case eBatchSchedulingContents.NoWrite, eBatchSchedulingContents.SingleWCOnly, eBatchSchedulingContents.FirstShiftOnly, eBatchSchedulingContents.SingleShiftOnly, eBatchSchedulingContents.CompletionSchedulesOnly
                    'Don't Check any locks in this case
                Case Else
                    If _bAligningRealSchedule = False Then
                        ' Card locks are checked before work-centre locks, and each check shows
                        ' its own message; these cancels return at once without the later
                        ' warnings.
                        If CheckBatchRecordLocks(typConnection) = False Then
                            _bCanceledWithoutChange = True
                            Return False
                        End If

                        If CheckWorkCentreRecordLocks(True, typConnection) = False Then
                            _bCanceledWithoutChange = True
                            Return False
                        End If
                    End If
            End Select
            'Find out if the Default Work Centre for the Batch Card is in the list of Display/Scheduled Work Centres
            Dim bHasDefaultWorkCentre As Boolean = False
            ' If the default link appears more than once, the last match is kept.
            For Each fmtThis As cls_VALLATRO_FMWorkCentre In _glFMWorkCentres
                If fmtThis.ID = _typBatchCard.FMWorkCentreID Then
                    bHasDefaultWorkCentre = True
                    _typDefFMWorkCentre = fmtThis
                End If
            Next
            If bHasDefaultWorkCentre = False Then
                ' Not in the list: a single-candidate run takes that candidate, otherwise the
                ' default link is read by its own ID.
                If (ScheduleContents = eBatchSchedulingContents.FirstShiftOnly Or ToWorkCentreID > 0) And _glFMWorkCentres.Count = 1 Then
                    _typDefFMWorkCentre = _glFMWorkCentres(0)
                Else
                    _typDefFMWorkCentre = clsFMWorkCentre.GetVALLATRO_FMWorkCentre(_typBatchCard.FMWorkCentreID, typConnection, True)
                End If
            End If
            'Check First if the Default Work Centre has Any Preferred Shifts
            If _typDefFMWorkCentre._WorkCentre.PreferredShifts.Count = 0 AndAlso GenerateWARNMessages AndAlso Not _gllWarn_NoPreferredShift_WCID.Contains(_typDefFMWorkCentre._WorkCentre.ID) Then
                _gllWarn_NoPreferredShift_WCID.Add(_typDefFMWorkCentre._WorkCentre.ID)
                _alErrorMessages.Add(String.Format("WARN: Batch Code {0}, No Preferred Shifts assigned to Work Centre {1}", _typBatchCard.BatchNumber, _typDefFMWorkCentre._WorkCentre.Code) & vbNewLine)
            End If

            ' A work centre counts as having no operatives when none of its preferred shifts has a
            ' positive Preference; FindNextAvailableShift then finds nothing there by default.
            Dim bZeroOpWC As Boolean = True
            For iPoint As Integer = 0 To _typDefFMWorkCentre._WorkCentre.PreferredShifts.Count - 1
                If _typDefFMWorkCentre._WorkCentre.PreferredShifts(iPoint).Preference > 0 Then bZeroOpWC = False
            Next

            If bZeroOpWC And _bAligningRealSchedule = False Then
                If ScheduleContents = eBatchSchedulingContents.FirstShiftOnly Then
                    _alErrorMessages.Add(String.Format("ERROR: Batch Code {0}, No +ve Shift Preference in Work Centre {1}.  This is essential", _typBatchCard.BatchNumber, _typDefFMWorkCentre._WorkCentre.Code) & vbNewLine)
                    Exit Try
                Else
                    ' Shares the no-preferred-shift list, so a work centre already warned about
                    ' above gets no second warning here.
                    If GenerateWARNMessages AndAlso Not _gllWarn_NoPreferredShift_WCID.Contains(_typDefFMWorkCentre._WorkCentre.ID) Then
                        _gllWarn_NoPreferredShift_WCID.Add(_typDefFMWorkCentre._WorkCentre.ID)
                        _alErrorMessages.Add(String.Format("WARN: Batch Code {0}, No +ve Shift Preference in Work Centre {1}", _typBatchCard.BatchNumber, _typDefFMWorkCentre._WorkCentre.Code) & vbNewLine)
                    End If
                End If
            End If

            ' Tested after the default-link loop, which does nothing on an empty list.
            If _glFMWorkCentres.Count = 0 Then
                _alErrorMessages.Add(String.Format("ERROR: Batch Code {0}, No Work Centres assigned to Formula ID {1} Code {2}", _typBatchCard.BatchNumber, _typBatchCard.FormulaID,
                                                   _typBatchCard.Formula.Code) & vbNewLine)
                Exit Try
            End If
            ' Alternatives exist unless the only candidate is the default work centre;
            ' FirstShiftOnly never uses them.
            If ScheduleContents <> eBatchSchedulingContents.FirstShiftOnly Then
                If _glFMWorkCentres.Count = 1 AndAlso _glFMWorkCentres(0).WorkCentreID = _typDefFMWorkCentre.WorkCentreID Then
                    _bHasAlternativeWorkCentres = False
                    If _bAllowAlternativeWorkCentres AndAlso Not _gllWarn_NoAlternativeWC_FormulaID.Contains(_typBatchCard.FormulaID) Then
                        If GenerateWARNMessages Then
                            _alErrorMessages.Add(String.Format("WARN: Batch Code {0}, No Alternative Work Centres for Formula ID {1}, Code {2}", _typBatchCard.BatchNumber, _typBatchCard.FormulaID,
                                                               _typBatchCard.Formula.Code) & vbNewLine)
                        End If
                        _gllWarn_NoAlternativeWC_FormulaID.Add(_typBatchCard.FormulaID) 'complain once only
                    End If
                Else
                    _bHasAlternativeWorkCentres = True
                End If 'there is only ONE ON THE LIST OF work centres
            Else
                _bHasAlternativeWorkCentres = False
            End If
            ' Lists alternative centres with no positive preference; the WARN fires only when none
            ' of them has one.
            If _bHasAlternativeWorkCentres AndAlso _bAllowAlternativeWorkCentres Then
                Dim bThereAreNoPositiveOptions As Boolean = True
                Dim sFMWCCodes As String = ""
                For Each fmtThis As cls_VALLATRO_FMWorkCentre In _glFMWorkCentres

                    If _typDefFMWorkCentre.WorkCentreID <> fmtThis.WorkCentreID Then 'only check other work centres
                        Dim bZeroOperatives As Boolean = True
                        For iPoint As Integer = 0 To fmtThis._WorkCentre.PreferredShifts.Count - 1
                            If fmtThis._WorkCentre.PreferredShifts(iPoint).Preference > 0 Then
                                bThereAreNoPositiveOptions = False
                                bZeroOperatives = False
                            End If
                        Next iPoint
                        If bZeroOperatives Then
                            If sFMWCCodes <> "" Then sFMWCCodes += ","
                            sFMWCCodes += fmtThis._WorkCentre.Code
                        End If
                    End If
                Next
                If bThereAreNoPositiveOptions AndAlso GenerateWARNMessages Then
                    _alErrorMessages.Add(String.Format("WARN: Batch Code {0}, No +ve Shift Preference in any Alternative Work Centres {1}", _typBatchCard.BatchNumber, sFMWCCodes) & vbNewLine)
                End If
            End If
            If _Buffer_Shifts Is Nothing Then
                _Buffer_Shifts = clsShift.GetAllShifts(typConnection)
            End If

            ' The block count restarts, and the view is loaded only when not already held, so a
            ' view shared from an earlier call is reused with its rows.
            _iNumberScheduledBlocks = 0
            LoadBufferCurrentSchedules(typConnection)


            bSuccess = True


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function


    ''' <summary>
    ''' Removes this run's plans. With file buffers the view is reverted in memory, and with
    ''' bRemoveFixedEntries the Planned lists are cleared as well. Otherwise rows are deleted by
    ''' card or by plan ID, the view is reloaded, and the block count is reset and the Planned
    ''' lists are cleared. The result is True unless an exception occurs or the delete fails,
    ''' whether or not anything was deleted.
    ''' </summary>
    Private Function RemoveProcessingSchedules(bDeleteBatchCardID As Boolean, bRemoveFixedEntries As Boolean, typConnection As IConnectionVars, Optional ByRef lTopMostMasterBatchID As Long = 0,
                            Optional ByRef iDependencyDepth As Integer = 0, Optional ByRef lBatchPlanHeaderID As Long = 0) As Boolean
        Dim bSuccess As Boolean
        Dim lTempBatchPlanHeaderID As Long

        Try
            Dim sSQL As String = ""
            Dim sWhere As String = ""
            If _bUseFileWriteBuffers Then

                clsPlanningCommon.RevertBufferCurrentSchedules(_dtvCurrentSchedules, bRemoveFixedEntries, typConnection, BatchCardID)

                If bRemoveFixedEntries = True Then 'The Buffer only has the schedules for the current Batch Card

                    PlannedDuration.Clear()
                    PlannedNewBatchPlanIDs.Clear()
                    PlannedQtyUOMID.Clear()
                    PlannedQuantity.Clear()
                    PlannedShifts.Clear()
                    PlannedShiftStart.Clear()
                    PlannedStartDates.Clear()

                    PlannedWorkCentres.Clear()
                    _iNumberScheduledBlocks = 0
                End If
            Else

                If bDeleteBatchCardID Then
                    'Get all schedules related to this Batch Card ID that are NOT locked 
                    sWhere = " [BatchCardID] IN (" & BatchCardID & ")"
                Else
                    sWhere = " [ID] IN (" & BatchCardPlanID & ")"
                End If

                ' The existence lookup also fills the ByRef master batch, depth and header values
                ' from the matching rows; with no match the delete is skipped and the call still
                ' succeeds.
                If clsBatchCardPlan.ExistVALLATRO_BatchCardPlan(" WHERE " & sWhere, typConnection, 0, lTopMostMasterBatchID, iDependencyDepth, lTempBatchPlanHeaderID, 1) Then
                    sSQL = clsBatchCardPlan.GetSQL_Delete_VALLATRO_BatchCardPlan(sWhere, typConnection)

                    bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
                    If bSuccess = False Then Exit Try
                End If
                ' Assigned whether or not rows matched.
                lBatchPlanHeaderID = lTempBatchPlanHeaderID
                'Resync the Current schedules buffer
                LoadBufferCurrentSchedules(typConnection, True)

                PlannedDuration.Clear()
                PlannedNewBatchPlanIDs.Clear()
                PlannedQtyUOMID.Clear()
                PlannedQuantity.Clear()
                PlannedShifts.Clear()
                PlannedShiftStart.Clear()
                PlannedStartDates.Clear()
                PlannedWorkCentres.Clear()

                _iNumberScheduledBlocks = 0


            End If
            bSuccess = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess

    End Function
    ''' <summary>
    ''' Deletes stored plans in one of three scopes: every plan of BatchCardID, every plan ID in the
    ''' plan buffer for MasterBatchSchedule, or the single BatchCardPlanID. A zero ID or empty
    ''' buffer returns False without deleting. With bPromptIfExist it first checks for rows and asks
    ''' the user, returning False on No and True with nothing to delete; without it the delete runs
    ''' unconditionally.
    ''' </summary>
    Private Function RemoveSchedules(bPromptIfExist As Boolean, bDeleteBatchCardID As Boolean, lTopMostMasterBatchID As Long, typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Dim bExists As Boolean
        Try
            'Get all schedules related to this Batch Card ID that are NOT locked 
            Dim sSQL As String = ""
            Dim sWhere As String = ""
            If bDeleteBatchCardID Then
                If BatchCardID = 0 Then Exit Try
                sWhere = " [BatchCardID] IN (" & BatchCardID & ")"
            Else
                If ScheduleType = eBatchSchedulingType.MasterBatchSchedule Then
                    If _sdBuffer_BatchCardPlan Is Nothing OrElse _sdBuffer_BatchCardPlan.Count = 0 Then
                        Exit Try
                    Else
                        ' Buffered plans 12, 15 and 20 give the clause [ID] IN (12,15,20).
                        Dim itemIDs As String = String.Join(",", _sdBuffer_BatchCardPlan.Values.ToList().Select(Function(e) e.ID).ToList().Select(Function(itemID) itemID.ToString()).ToArray())

                        sWhere = " [ID] IN (" & itemIDs & ")"
                    End If
                Else
                    If BatchCardPlanID = 0 Then Exit Try
                    sWhere = " [ID] IN (" & BatchCardPlanID & ")"
                End If
            End If

            If bPromptIfExist = True Then

                bExists = clsBatchCardPlan.ExistVALLATRO_BatchCardPlan(" WHERE " & sWhere, typConnection, 0, lTopMostMasterBatchID, 0, 0, 1)

                If bExists = True Then
                    Dim DLGResult As MsgBoxResult
                    ' The question differs when the card belongs to a master batch; both name the
                    ' batch number InitializeProcessing loaded.
                    If lTopMostMasterBatchID > 0 Then
                        DLGResult = typConnection.chlHandler.MLMsg_Handler("clsBatchPlanning_1", MsgBoxStyle.Question Or vbYesNo, {_typBatchCard.BatchNumber})

                    Else
                        DLGResult = typConnection.chlHandler.MLMsg_Handler("clsBatchPlanning_2", MsgBoxStyle.Question Or vbYesNo, {_typBatchCard.BatchNumber})

                    End If

                    If DLGResult = MsgBoxResult.No Then
                        bSuccess = False
                        Exit Try
                    End If
                End If
            End If
            If bExists Or bPromptIfExist = False Then
                sSQL = clsBatchCardPlan.GetSQL_Delete_VALLATRO_BatchCardPlan(sWhere, typConnection)
                bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            Else
                bSuccess = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function
    ''' <summary>
    ''' Deletes every stored plan of BatchCardID, asking first when bPromptIfExist is set;
    ''' lTopMasterBatchCardID feeds the existence check and picks which question is asked.
    ''' </summary>
    Public Function ClearSchedules(bPromptIfExist As Boolean, lTopMasterBatchCardID As Long, typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try
            bSuccess = RemoveSchedules(bPromptIfExist, True, lTopMasterBatchCardID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function
    ''' <summary>
    ''' Hours for a quantity at the rate of the current procedure and product, read through a cached
    ''' finished-product row. Sets _decUsing_UnitsPerHour as a side effect, which later conversions
    ''' between hours and quantity rely on. Example: 4500 units at 900 Uph give 5 hours.
    ''' </summary>
    Private Function GetBatchCardDuration(decBatchQuantity As Decimal, typConnection As IConnectionVars) As Double
        Dim dDuration As Double = 0
        Try
            Dim typProcFinProd As New cls_VALLATRO_ProcedureFinProduct
            Dim sWhere As String = " WHERE [ProcedureID] = " & _typProcedure.ID & " AND [ProductID] = " & _typBatchCard.ProductID

            If _sdBuffer_ProcFinProd Is Nothing Then _sdBuffer_ProcFinProd = New SortedDictionary(Of Long, SortedDictionary(Of Long, cls_VALLATRO_ProcedureFinProduct))
            If _sdBuffer_ProcFinProd.ContainsKey(_typBatchCard.ProductID) Then
                Dim sdProcFinProd As New SortedDictionary(Of Long, cls_VALLATRO_ProcedureFinProduct)
                sdProcFinProd = _sdBuffer_ProcFinProd(_typBatchCard.ProductID)
                If sdProcFinProd.ContainsKey(_typProcedure.ID) Then
                    typProcFinProd = sdProcFinProd(_typProcedure.ID)
                End If
            End If

            ' A cached row with ID 0 counts as a miss and is read again; the fresh row is cached
            ' only when the procedure key is absent.
            If typProcFinProd Is Nothing OrElse typProcFinProd.ID = 0 Then
                typProcFinProd = clsProcedureFinProduct.GetVALLATRO_ProcedureFinProduct(sWhere, typConnection)
                If _sdBuffer_ProcFinProd.ContainsKey(_typBatchCard.ProductID) Then
                    Dim sdProcFinProd As New SortedDictionary(Of Long, cls_VALLATRO_ProcedureFinProduct)
                    sdProcFinProd = _sdBuffer_ProcFinProd(_typBatchCard.ProductID)
                    If sdProcFinProd.ContainsKey(_typProcedure.ID) = False Then
                        sdProcFinProd.Add(_typProcedure.ID, typProcFinProd)
                    End If
                Else
                    Dim sdProcFinProd As New SortedDictionary(Of Long, cls_VALLATRO_ProcedureFinProduct)
                    sdProcFinProd.Add(_typProcedure.ID, typProcFinProd)
                    _sdBuffer_ProcFinProd.Add(_typBatchCard.ProductID, sdProcFinProd)
                End If

            End If

            ' A zero rate falls back to the default and warns once per procedure, quoting the
            ' resulting hours: 3000 units at 1500 Uph report 2.00 hrs.
            If typProcFinProd.UnitsPerHour = 0 Then
                'create a WARN error
                dDuration = decBatchQuantity / _dDefaultUnitsPerHour
                _decUsing_UnitsPerHour = _dDefaultUnitsPerHour
                If _gllWarn_UnitsPerHour_ProcedureID.Contains(_typProcedure.ID) = False Then
                    If GenerateWARNMessages Then
                        _alErrorMessages.Add(
                        String.Format("WARN: Batch Code {0}, Zero Units Per Hour for Procedure ID {1}, using {2} Uph becoming {3:n2} hrs",
                                      _typBatchCard.BatchNumber, _typProcedure.ID, _decUsing_UnitsPerHour, dDuration) & vbNewLine)
                    End If
                    _gllWarn_UnitsPerHour_ProcedureID.Add(_typProcedure.ID)

                End If
            Else
                dDuration = decBatchQuantity / typProcFinProd.UnitsPerHour
                _decUsing_UnitsPerHour = typProcFinProd.UnitsPerHour
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dDuration
    End Function
    ''' <summary>
    ''' Only a fixed-capacity link (MinQuantity equal to MaxQuantity and above 0) is tested; any
    ''' other returns True with bIsThisWCFixedCapacity False and 0 hours. For a fixed link the new
    ''' plus already-booked quantity, converted to the capacity unit when units differ, must lie
    ''' within 0.1 of a multiple of MinQuantity, or it warns once per link and returns False. With
    ''' 500, 1000 passes and 1200 fails. decHoursNeededForFixedQTY is the new quantity alone over
    ''' the current rate.
    ''' </summary>
    Private Function CheckWorkCentreCapacityLimits(ByVal typFMWorkCentre As cls_VALLATRO_FMWorkCentre, decQtyToSchedule As Decimal, decQTYAlreadyScheduled As Decimal, ByRef bIsThisWCFixedCapacity As Boolean, ByRef decHoursNeededForFixedQTY As Decimal, typConnection As IConnectionVars) As Boolean
        Dim bWCMinMaxOK As Boolean = True
        Try
            decHoursNeededForFixedQTY = 0
            bIsThisWCFixedCapacity = False
            If typFMWorkCentre.MinQuantity = typFMWorkCentre.MaxQuantity And typFMWorkCentre.MinQuantity > 0 Then
                'Get the Min Units Per Hour
                bIsThisWCFixedCapacity = True
                Dim decQTYRequiredPlusAlreadyScheduled As Decimal
                'in WORK CENTRE UNITS
                If _typBatchCard.UOMID <> typFMWorkCentre.CapacityUOMID Then ' The BatchQTY and the Fixed Capacity are not in the same Unit of Measure
                    decQTYRequiredPlusAlreadyScheduled = clsUnitOfMeasure.GetUnitOfMeasureQty(_typBatchCard.UOMID, typFMWorkCentre.CapacityUOMID, _typBatchCard.ProductID, decQtyToSchedule + decQTYAlreadyScheduled, typConnection)
                Else
                    decQTYRequiredPlusAlreadyScheduled = decQtyToSchedule + decQTYAlreadyScheduled
                End If
                If GetMultipleOfDifference(decQTYRequiredPlusAlreadyScheduled, typFMWorkCentre.MinQuantity, typConnection) > 0.1 Then
                    If GenerateWARNMessages Then
                        If _gllWarn_WCFixedCapacity.Contains(typFMWorkCentre.ID) = False Then
                            _gllWarn_WCFixedCapacity.Add(typFMWorkCentre.ID)
                            Dim sUOMID As String = typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", SearchParam_Types.ID, typFMWorkCentre.CapacityUOMID, SearchParam_SortByTypes.ID)
                            _alErrorMessages.Add(String.Format("WARN: Batch Code {0}, Multiples of the fixed capacity {1} {2} for Formula ID {3} Code {4} unsatisfied in Work Centre {5}",
                                                               _typBatchCard.BatchNumber, typFMWorkCentre.MinQuantity, sUOMID, _typBatchCard.FormulaID, _typBatchCard.Formula.Code,
                                                               typFMWorkCentre._WorkCentre.Description) & vbNewLine)
                        End If
                    End If 'generate warn messages
                    bWCMinMaxOK = False
                End If
                If _decUsing_UnitsPerHour <> 0 Then
                    decHoursNeededForFixedQTY = decQtyToSchedule / _decUsing_UnitsPerHour
                Else
                    clsCommonFunctions.DebugWriteline("Problem here")
                End If
            End If 'Min and max quantities are the same and greater than Zero

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bWCMinMaxOK
    End Function
    ''' <summary>
    ''' Splits the remaining hours into blocks, one shift at a time, starting on the default work
    ''' centre and stepping through days. Each block found by ExamineWorkCentre is stamped and
    ''' subtracted. Returns False with an ERROR when a block cannot be placed, or with
    ''' bFailedDueToNoContiguousTimesFound set when a later block could not stay contiguous. Writing
    ''' modes then refresh this card's links.
    ''' </summary>
    Private Function FindBatchCardPlanSchedule(ByRef bFailedDueToNoContiguousTimesFound As Boolean, typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Dim bNullMustBeReady As Boolean
        Dim decHoursScheduled As Decimal  'These will be the best values found - within examination subroutine
        Dim decQTYScheduled As Decimal
        Dim tsTimeUntilReady As TimeSpan
        Try
            Dim typStartingShift As New cls_Shift
            Dim typBestFMWorkCentre As New cls_MFG_WorkCentre 'Best found FMWorkCentre
            Dim bFoundShift As Boolean = False
            Dim bLoopItemSuccessFoundShift As Boolean
            Dim dtDateBatchCanStart As Date  '6 Am today unless set otherwise (by the Calling procedure)
            Dim dtDateShiftCanStart As Date  '6 Am today unless set otherwise (by the Calling procedure)
            Dim bNextDayOnly As Boolean
            Dim lLoopCounter As Long = 0
            Dim decRemainingHoursToSchedule As Decimal
            Dim decRemainingQtyToSchedule As Decimal
            Dim bFirstPass As Boolean = True

            bFailedDueToNoContiguousTimesFound = False

            ' DatePossibleStart converts from Nullable implicitly; InitializeProcessing has
            ' already required a start outside alignment.
            dtDateBatchCanStart = DatePossibleStart
            If DateShiftCanStart Is Nothing = False Then
                dtDateShiftCanStart = DateShiftCanStart
            Else
                dtDateShiftCanStart = DatePossibleStart
            End If
            decRemainingHoursToSchedule = BatchTotalDuration
            decRemainingQtyToSchedule = BatchTotalQuantity

            ' The best work centre starts as the default one, and later blocks are searched from
            ' the centre that took the previous block.
            typBestFMWorkCentre = _typDefFMWorkCentre._WorkCentre
            ' Each pass stamps one block and subtracts its hours and quantity; only the hours end
            ' the loop, the quantity is tracked alongside.
            Do While decRemainingHoursToSchedule > 0
                If bFirstPass Then
                    bFirstPass = False
                Else
                    ' After the first block the start moves to the next available shift of that
                    ' centre, so blocks follow one another.
                    FindNextAvailableShift(dtDateBatchCanStart, typBestFMWorkCentre, typConnection, typStartingShift, False)
                End If


                bLoopItemSuccessFoundShift = False
                bFoundShift = False
                lLoopCounter = 0
                Do While bLoopItemSuccessFoundShift = False
                    bNextDayOnly = False
                    If _iNumberScheduledBlocks = 0 Then 'For the first batch of the day Keep the number of Formula in the same Shift to just ONE
                        bNullMustBeReady = True
                    Else  'Check if we are ALLOWING multiple Formula in the SAME SHIFT
                        'Get the total quantity currently planned, this is to see if we are still
                        'ALLOWING multiple Formula in the same Shift  (Test if we are getting close to the Batch Card Qty amount
                        Dim decQtyCurrentlyPlanned As Decimal
                        ' Quantity stamped plus quantity left is compared with the card quantity
                        ' in writing modes, and with BatchTotalQuantity in NoWrite and
                        ' FirstShiftOnly; at or above it the flag passed as
                        ' bAllowMixedBatchesInShift is True. Example: 600 stamped and 400 left
                        ' against 1000 gives True.
                        decQtyCurrentlyPlanned = 0
                        For iFindSum As Integer = 0 To PlannedNumberOfBlocks - 1
                            decQtyCurrentlyPlanned += PlannedQuantity(iFindSum)
                        Next
                        If ScheduleContents <> eBatchSchedulingContents.NoWrite And ScheduleContents <> eBatchSchedulingContents.FirstShiftOnly Then
                            If decQtyCurrentlyPlanned + decRemainingQtyToSchedule >= _typBatchCard.Quantity Then
                                bNullMustBeReady = True
                            Else 'we are still early enough in the Batch Card Qties
                                bNullMustBeReady = False
                            End If
                        Else 'First shift Only
                            If decQtyCurrentlyPlanned + decRemainingQtyToSchedule >= BatchTotalQuantity Then
                                bNullMustBeReady = True
                            Else 'we are still early enough in the Batch Card Qties
                                bNullMustBeReady = False
                            End If
                        End If

                    End If
                    ' ExamineWorkCentre moves dtDateBatchCanStart, dtDateShiftCanStart and
                    ' typStartingShift to the chosen shift and returns the hours and quantity it
                    ' can take there.
                    If ExamineWorkCentre(_typDefFMWorkCentre, decRemainingHoursToSchedule, decRemainingQtyToSchedule, dtDateBatchCanStart, dtDateShiftCanStart,
                                             typStartingShift, decHoursScheduled, decQTYScheduled, typConnection, bNullMustBeReady, bNextDayOnly) Then
                        typBestFMWorkCentre = _typDefFMWorkCentre._WorkCentre
                        bFoundShift = True
                    End If

                    If bFoundShift Then
                        bLoopItemSuccessFoundShift = True
                        ' Offsets the increment below so a successful step does not count toward
                        ' the loop guard.
                        lLoopCounter = lLoopCounter - 1
                    Else
                        ' Only blocks after the first can end the search this way;
                        ' FindBatchSchedule then retries from the next shift.
                        If _bOptionKeepProductContiguous AndAlso _iNumberScheduledBlocks > 0 Then
                            If bNextDayOnly Then 'This means there NO FREE TIME in the shift at all, not just none at this time on this shift
                                bFailedDueToNoContiguousTimesFound = True
                                bSuccess = False
                                Exit Try
                            End If
                        End If

                        ' Without a deadline, or with at least a full day left, the search steps
                        ' to midnight of the next day and that centre's next available shift,
                        ' allowing mixing again. With under a day left, for example 18 hours (0.75
                        ' days), the block is abandoned and reported below.
                        If DateMustBeReady Is Nothing = False Then
                            tsTimeUntilReady = DateMustBeReady.Value.Subtract(dtDateBatchCanStart)
                        End If
                        'Has not found any availability
                        'Try the next Day
                        If DateMustBeReady Is Nothing OrElse tsTimeUntilReady.TotalDays >= 1 Then
                            dtDateBatchCanStart = dtDateBatchCanStart.AddDays(1).Date
                            dtDateShiftCanStart = dtDateBatchCanStart.Date
                            FindNextAvailableShift(dtDateShiftCanStart, typBestFMWorkCentre, typConnection, typStartingShift, False)
                            bNullMustBeReady = True
                        Else
                            bNullMustBeReady = False
                            If tsTimeUntilReady.TotalDays < 1 Then
                                bNullMustBeReady = False
                                bLoopItemSuccessFoundShift = True

                            End If
                        End If

                    End If

                    ' Alternatives are tried on the same dates only when mixing was disallowed and
                    ' nothing else settled the step; each is examined with mixing allowed, and the
                    ' first that fits is taken.
                    If _bAllowAlternativeWorkCentres And _bHasAlternativeWorkCentres AndAlso
                                bFoundShift = False And bLoopItemSuccessFoundShift = False And
                                bNullMustBeReady = False Then
                        For Each fmtNewWCThis As cls_VALLATRO_FMWorkCentre In _glFMWorkCentres
                            If fmtNewWCThis.ID <> _typDefFMWorkCentre.ID Then
                                'Work Centres in turn for the same shift
                                If ExamineWorkCentre(fmtNewWCThis, decRemainingHoursToSchedule, decRemainingQtyToSchedule, dtDateBatchCanStart, dtDateShiftCanStart, typStartingShift, decHoursScheduled, decQTYScheduled, typConnection, True, bNextDayOnly) Then
                                    typBestFMWorkCentre = fmtNewWCThis._WorkCentre
                                    bFoundShift = True
                                    Exit For
                                End If
                            End If
                        Next

                    End If
                    If bFoundShift Then
                        bLoopItemSuccessFoundShift = True

                    End If
                    lLoopCounter = lLoopCounter + 1
                    ' Guard: a debug note at 100 rounds, and the inner loop ends after 301 rounds
                    ' without a shift, which is then reported as unscheduled.
                    If lLoopCounter = 100 Then
                        clsCommonFunctions.DebugWriteline("Too many loops")
                    End If
                    If lLoopCounter > 300 Then
                        Exit Do
                    End If
                Loop
                ' The message gives what was left when the search stopped.
                If bFoundShift = False Then
                    _alErrorMessages.Add(String.Format("ERROR: Batch Code {0}, QTY unscheduled {1:n2} {2}, Hours unscheduled {3:n2} ", _typBatchCard.BatchNumber, decRemainingQtyToSchedule, _typBatchCard._UOMCode, decRemainingHoursToSchedule) & vbNewLine)
                    Exit Try
                End If
                'Shift found
                StampCurrentSchedule(typBestFMWorkCentre.ID, dtDateBatchCanStart, decHoursScheduled, typStartingShift, dtDateShiftCanStart, decQTYScheduled, typConnection)
                decRemainingHoursToSchedule = decRemainingHoursToSchedule - decHoursScheduled
                decRemainingQtyToSchedule = decRemainingQtyToSchedule - decQTYScheduled
            Loop
            ' Writing modes refresh this card's links and estimated due date once all blocks are
            ' stamped.
            Select Case ScheduleContents
                Case eBatchSchedulingContents.NoWrite, eBatchSchedulingContents.SingleWCOnly, eBatchSchedulingContents.FirstShiftOnly
                    'Don't write out anything
                Case Else
                    'Problem with Deadlock will need to put update in a Data/time dependent Select case scenario

                    clsBatchCardPlan.UpdateBatchCardsWithSchedule(typConnection, BatchCardID, False)
                    'don't UPDATE MASTER BATCH
                    clsBatchCardPlan.UpdateBatchCardWorkCentres(typConnection, BatchCardID, False)

                    clsBatchCardPlan.UpdateBatchCardWithEstimatedDueDate(typConnection, BatchCardID, False)
            End Select

            bSuccess = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Records one block: builds a plan from the arguments and the current card, saves it to the
    ''' database unless file buffers are on, mirrors it into _dtvCurrentSchedules, logs an INFO
    ''' message, and appends it to the Planned lists or adds it to the last block when the view
    ''' merged it. Returns False when a database insert or update fails.
    ''' </summary>
    Private Function StampCurrentSchedule(lWorkCentreID As Long, dtBatchStart As Date, dScheduledHours As Decimal, typShift As cls_Shift,
                                           dtShiftStartDate As Date, decScheduledQty As Decimal, typConnection As IConnectionVars, Optional bNotPlanned_ActualTimesUsed As Boolean = False)
        Dim lAlreadyScheduledID As Long
        Dim bMergedDetailsOnly As Boolean
        Try
            Dim typBCPadd As New cls_VALLATRO_BatchCardPlan
            Dim typWCThis As New cls_MFG_WorkCentre

            ' Each work centre is read once and cached; later calls take a clone of the cached
            ' entry.
            If _sdBuffer_WorkCentre IsNot Nothing Then
                If _sdBuffer_WorkCentre.ContainsKey(lWorkCentreID) Then
                    typWCThis = _sdBuffer_WorkCentre.Item(lWorkCentreID).Clone
                Else
                    typWCThis = clsWorkCentre.GetMFG_WorkCentre(lWorkCentreID, typConnection)
                    _sdBuffer_WorkCentre.Add(lWorkCentreID, typWCThis)
                End If
            Else
                If _sdBuffer_WorkCentre Is Nothing Then _sdBuffer_WorkCentre = New SortedDictionary(Of Long, cls_MFG_WorkCentre)
                typWCThis = clsWorkCentre.GetMFG_WorkCentre(lWorkCentreID, typConnection)
                _sdBuffer_WorkCentre.Add(lWorkCentreID, typWCThis)
            End If

            'Prepare a new Batch Card Plan object
            typBCPadd.BatchCardID = BatchCardID
            typBCPadd.WarehouseID = _typBatchCard.WarehouseID
            typBCPadd.WorkCentreID = lWorkCentreID
            typBCPadd.BatchDateTime = dtBatchStart
            typBCPadd.DurationHours = dScheduledHours
            typBCPadd.ShiftID = typShift.ID
            typBCPadd.ShiftStartDate = dtShiftStartDate
            typBCPadd.Quantity = decScheduledQty
            ' The first buffered plan of this card supplies TopMostMasterBatchID, replacing the
            ' property for the rest of the run.
            If _Buffer_BatchCardPlan IsNot Nothing Then
                For Each bcpThis In _sdBuffer_BatchCardPlan.Values
                    If bcpThis.BatchCardID = BatchCardID Then
                        TopMostMasterBatchID = bcpThis.TopMostMasterBatchID
                        Exit For
                    End If
                Next
            End If
            typBCPadd.TopMostMasterBatchID = TopMostMasterBatchID
            typBCPadd.DependencyDepth = DependencyDepth
            typBCPadd.UOMID = _typBatchCard.UOMID
            typBCPadd.BatchPlanHeaderID = BatchPlanHeaderID
            ' The ID starts as BatchCardPlanID; the existence check below can replace it with a
            ' matching stored row's ID, which is then updated instead of inserted.
            typBCPadd.ID = BatchCardPlanID

            If _bUseFileWriteBuffers = False Then

                If clsBatchCardPlan.ExistVALLATRO_BatchCardPlan(typBCPadd, typConnection, lAlreadyScheduledID) Then
                    typBCPadd.ID = lAlreadyScheduledID
                    If clsBatchCardPlan.UpdateVALLATRO_BatchCardPlan(typBCPadd, typConnection) = False Then
                        Return False 'from Updated BatchCardplan
                    End If
                Else 'INSERT THE BATCH CARD PLAN
                    If clsBatchCardPlan.InsertVALLATRO_BatchCardPlan(typBCPadd, typConnection) = False Then
                        Return False  'from InsertBatchCardPlan
                    End If
                    PlannedNewBatchPlanIDs.Add(typConnection.dbcConnector.Identity)
                    'If it's the FIRST of the Blocks that are being scheduled. Get this BatchCardPlan ID number for Purposes of calculating the Number of Hours Allocated progressively
                    If BatchCardPlanID > 0 Then
                        BatchCardPlanID = typConnection.dbcConnector.Identity
                    End If
                End If

            End If
            ' bAddQtyToCompletions is passed as True, so a block for the same shift, work centre,
            ' card and shift date as an actual-time row (ID -1) is added into that row.
            UpdateBufferCurrentSchedules(typBCPadd, bNotPlanned_ActualTimesUsed, True, bMergedDetailsOnly, typConnection)
            If GenerateINFOMessages Then
                If bNotPlanned_ActualTimesUsed Then
                    _alErrorMessages.Add(String.Format("INFO: Batch Card {0}, Formula {1} {6:n2} {7} Produced on {2:ddd d/M/yy hh:mm tt} in {3}, {4} in {5:n2} hrs ", _typBatchCard.BatchNumber, _typBatchCard.Formula.Code, dtBatchStart, typWCThis.Code, typShift.Name, dScheduledHours, decScheduledQty, _typBatchCard._UOMCode) & vbNewLine)

                Else
                    _alErrorMessages.Add(String.Format("INFO: Batch Card {0}, Formula {1} scheduled on {2:ddd d/M/yy hh:mm tt} in {3}, {4} for {5:n2} hrs, Qty {6:n2} {7} ", _typBatchCard.BatchNumber, _typBatchCard.Formula.Code, dtBatchStart, typWCThis.Code, typShift.Name, dScheduledHours, decScheduledQty, _typBatchCard._UOMCode) & vbNewLine)
                End If
            End If
            ' A merge adds to the last block in the Planned lists, while the view row already
            ' holds the summed figures.
            If bMergedDetailsOnly Then
                PlannedDuration(_iNumberScheduledBlocks - 1) += dScheduledHours
                PlannedQuantity(_iNumberScheduledBlocks - 1) += decScheduledQty
            Else

                PlannedShifts.Add(typShift)
                PlannedWorkCentres.Add(typWCThis)
                PlannedStartDates.Add(dtBatchStart)
                PlannedShiftStart.Add(dtShiftStartDate)
                PlannedDuration.Add(dScheduledHours)
                PlannedQuantity.Add(decScheduledQty)
                PlannedQtyUOMID.Add(_typBatchCard.UOMID)
                _iNumberScheduledBlocks += 1
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Examines four candidate shifts of one work centre from the given dates and picks the first,
    ''' in sorted order, that can take the whole remaining time, or failing that part of it. On
    ''' success it returns the shift, the hours and quantity to stamp (hours times the current
    ''' rate), and a start placed after hours already booked. bAllowMixedBatchesInShift False stops
    ''' the scan at the first shift holding another formula.
    ''' </summary>
    Private Function ExamineWorkCentre(typFMWCentre As cls_VALLATRO_FMWorkCentre,
                                        decHoursToSchedule As Decimal, decQtyToSchedule As Decimal,
                                        ByRef dtDateToExamine As Date, ByRef dtShiftActualStartDate As Date,
                                        ByRef typFoundShift As cls_Shift, ByRef decHoursScheduled As Decimal,
                                        ByRef decQtyScheduled As Decimal, typConnection As IConnectionVars, Optional bAllowMixedBatchesInShift As Boolean = True,
                                        Optional ByRef bAvailableShiftsFound As Boolean = False) As Boolean
        Dim bSuccess As Boolean = False
        Dim decHoursAvailable As Decimal
        Dim decHoursConsumed As Decimal
        Dim bFixedCapacityWC As Boolean
        Dim bViolatesCapacityLimits As Boolean
        Dim dtFirstAvailableStart As Date
        Try
            Dim bSubstantialHoursAvailable As Boolean
            Dim bEnoughHoursAvailable As Boolean
            Dim dHoursAvailable As Double
            Dim dtFoundDate As Date
            Dim bContainsOtherFormulaOrBCs As Boolean

            'Get the list of appropriate shifts
            ' DECIDE on which will be the FIRST CHOICE of shifts.
            Dim llShifts As New List(Of cls_Shift)
            Dim dtLoopDateToExamine As Date = dtShiftActualStartDate 'Buffer of the dtShiftActualStartDate parameter in case it changes in the Find Next Available Shift routine
            Dim typThisShift As New cls_Shift  'the routine finds the last FOUND shift (in order to position the FindNextAvailableShift routine
            decHoursScheduled = 0
            dtFoundDate = dtShiftActualStartDate
            'NOTE: in the next statement AND finding of Shift - the Add shift is called only once.
            If FindNextAvailableShift(dtLoopDateToExamine, typFMWCentre._WorkCentre, typConnection, typThisShift, True) Then
                llShifts.Add(typThisShift)
            End If
            ' Following shifts are added until the list holds four, and bAvailableShiftsFound is
            ' set as each is added.
            Do While llShifts.Count < 4
                Dim typNextShift As New cls_Shift
                FindNextAvailableShift(dtLoopDateToExamine, typFMWCentre._WorkCentre, typConnection, typNextShift, False)
                If llShifts.Count < 4 Then
                    bAvailableShiftsFound = True
                    llShifts.Add(typNextShift)
                End If
            Loop
            'SORT THE LIST OF SHIFTS, NEEDS AN IComparer Defined Interface function for this class
            'Additional Implementation coded in cls_Shift for .Sort
            llShifts.Sort()
            For Each typCurrentShift As cls_Shift In llShifts
                ' Substantial means the whole need fits in the shift's work hours less the
                ' empty-shift reduction, whatever is already booked there; it only decides whether
                ' a skip is reported.
                dHoursAvailable = clsShift.GetShiftWorkHours(typCurrentShift, typConnection) - _decReduceTimeAvailableInEmptyShiftByHours
                bSubstantialHoursAvailable = decHoursToSchedule <= dHoursAvailable
                ' dtShiftActualStartDate is ByRef, so the caller's shift date ends at the last
                ' shift examined even when none fits.
                dtShiftActualStartDate = typCurrentShift.StartTime

                If dtShiftActualStartDate.Date < dtFoundDate.Date And dtDateToExamine.TimeOfDay.TotalMinutes > 0 Then
                    'DO NOT BOTHER TO CHECK AN EARLIER DAY IF THE STARTING SHIFT OF A BATCH CARD WAS STARTED PART WAY THROUGH THE SHIFT, THE EARLIEST DAY WOULD BE A COMPLETED FORMULA DIFFERENT DAY
                Else
                    bContainsOtherFormulaOrBCs = False

                    'actual start and shift start may differ (for example if the batch started part way through the shift in the ACTUAL production against an earlier dated shift completely empty
                    If GetAvailableTimeInShift(dtShiftActualStartDate, typFMWCentre, typCurrentShift, decHoursAvailable, decHoursConsumed, dtFirstAvailableStart, decQtyToSchedule, bFixedCapacityWC, bViolatesCapacityLimits, bContainsOtherFormulaOrBCs, typConnection, False) Then
                        bEnoughHoursAvailable = decHoursToSchedule <= decHoursAvailable

                        ' With mixing disallowed, the first shift holding another formula ends the
                        ' whole scan, not just this candidate.
                        If bContainsOtherFormulaOrBCs And bAllowMixedBatchesInShift = False Then
                            bSuccess = False
                            Exit For 'COMPLETE EMPTY SHIFT ACROSS MULTIPLE WORK CENTRES
                        End If

                        'Try to Determine if Substantial enough hours are available for Fixed Capacity
                        If bFixedCapacityWC And bEnoughHoursAvailable = False Then
                            ' A fixed-capacity centre may use 10% beyond the free hours: 4.0 free
                            ' accepts up to 4.4 needed, so a 4.3-hour need fits.
                            bEnoughHoursAvailable = decHoursAvailable + _decAllowExtraAvailableTimeforFixCapWCPercent * decHoursAvailable >= decHoursToSchedule
                            If bEnoughHoursAvailable AndAlso GenerateINFOMessages Then
                                AddUniqueMessage(String.Format("INFO: Batch Code {0}: Managed to allow extra time (Total of {1:n2} hours) on Date {2:D} in Work Centre {3}, Shift {4} for Fixed Capacity Batch Card.", _typBatchCard.BatchNumber, decHoursToSchedule, dtDateToExamine.Date, typFMWCentre._WorkCentre.Code, typCurrentShift.Code) & vbNewLine, typConnection)
                            End If
                        End If
                    Else
                        bEnoughHoursAvailable = False
                    End If

                    ' Whole fit: quantity is recomputed from hours at the current rate, and the
                    ' start moves past booked hours, so a 06:00 shift with 2.5 booked hours starts
                    ' this block at 08:30.
                    If bEnoughHoursAvailable Then
                        typFoundShift = typCurrentShift
                        decHoursScheduled = decHoursToSchedule
                        decQtyScheduled = decHoursScheduled * _decUsing_UnitsPerHour
                        dtDateToExamine = ModifyStartTime(dtShiftActualStartDate, typCurrentShift, decHoursConsumed, typConnection)

                        bSuccess = True
                        Exit For 'FOUND THE SHIFT
                    Else
                        ' Partial fit when limits hold and the free hours, rounded by RoundNumber
                        ' to one place, exceed the reduction: the block takes the free hours less
                        ' _decReduceBatchTimeFitShiftByHours. Example: 3 hours needed and 1.25
                        ' free give a 1.25-hour block of 1.25 times the rate.
                        If bViolatesCapacityLimits = False Then
                            If Mod_GlobalVariables.gcmlFunction.RoundNumber(decHoursAvailable, 1) > _decReduceTimeAvailableInEmptyShiftByHours Then   'it is possible to schedule part of the batch card
                                typFoundShift = typCurrentShift
                                decHoursScheduled = decHoursAvailable - _decReduceBatchTimeFitShiftByHours
                                decQtyScheduled = decHoursScheduled * _decUsing_UnitsPerHour
                                dtDateToExamine = ModifyStartTime(dtShiftActualStartDate, typCurrentShift, decHoursConsumed, typConnection)

                                bSuccess = True
                                Exit For
                            End If
                            If GenerateINFOMessages Then
                                AddUniqueMessage(String.Format("INFO: Batch Code {0}: Date {1:D} Work Centre {2} Shift {3} only has {4:n3} hours available. Skipped.", _typBatchCard.BatchNumber, dtDateToExamine.Date, typFMWCentre._WorkCentre.Code, typCurrentShift.Code, decHoursAvailable) & vbNewLine, typConnection)
                            End If
                            bSuccess = bSuccess
                        ElseIf bSubstantialHoursAvailable AndAlso GenerateINFOMessages Then
                            AddUniqueMessage(String.Format("INFO: Batch Code {0}: Date {1:D} Work Centre {2} Shift {3} only has {4:n3} hours available. Skipped.", _typBatchCard.BatchNumber, dtDateToExamine.Date, typFMWCentre._WorkCentre.Code, typCurrentShift.Code, decHoursAvailable) & vbNewLine, typConnection)
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Adds the message only when an identical string is not already in _alErrorMessages, scanning
    ''' the list from the start each time.
    ''' </summary>
    Private Sub AddUniqueMessage(ascMsg As String, typConnection As IConnectionVars)
        Try
            Dim bFound As Boolean = False
            For iPoint As Integer = 0 To _alErrorMessages.Count - 1
                If _alErrorMessages(iPoint) = ascMsg Then bFound = True : Exit For
            Next
            If bFound = False Then _alErrorMessages.Add(ascMsg)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Reads the shift by ID and defers to the overload taking a shift.
    ''' </summary>
    Private Function IsDayUnavailable(dtDate As Date, lWarehouseID As Long, lWorkCentreID As Long, lShiftID As Long, typConnection As IConnectionVars, Optional ByRef lUnavailableDateID As Long = 0) As Boolean
        Try
            Dim typShift As cls_Shift = clsShift.GetShift(lShiftID, typConnection)
            Return IsDayUnavailable(dtDate, lWarehouseID, lWorkCentreID, typShift, typConnection, lUnavailableDateID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Result of clsUnavailableDates.IsDayUnavailable against the buffered dates; the shift
    ''' searches accept a shift only when this returns True. An exception returns the initial True.
    ''' </summary>
    Private Function IsDayUnavailable(dtDate As Date, lWarehouseID As Long, lWorkCentreID As Long, typShift As cls_Shift, typConnection As IConnectionVars, Optional ByRef lUnavailableDateID As Long = 0) As Boolean
        Dim bDayAvailable As Boolean = True

        Try
            bDayAvailable = clsUnavailableDates.IsDayUnavailable(dtDate, lWarehouseID, lWorkCentreID, typShift, _Buffer_UnavailableDates, typConnection, lUnavailableDateID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bDayAvailable
    End Function
    ''' <summary>
    ''' Works out how much of one shift on one date is free for this card. Booked plans come from
    ''' the database or the view; their hours are summed as consumed, same-formula quantity is
    ''' counted toward fixed capacity, and another formula sets bContainsOtherFormula. Returns True
    ''' when the shift can be used, with dHoursRemaining as the work hours less consumed hours, and
    ''' bViolatesWCLimits when capacity rules reject it.
    ''' </summary>
    Private Function GetAvailableTimeInShift(dtOnDate As Date, typFMWorkCentre As cls_VALLATRO_FMWorkCentre, typShift As cls_Shift, ByRef dHoursRemaining As Double, ByRef dHoursConsumed As Double, ByRef dFirstAvailableStartTime As Date, decQTYToSchedule As Decimal, ByRef bIsThisWCFixedCapacity As Boolean, ByRef bViolatesWCLimits As Boolean, ByRef bContainsOtherFormula As Boolean, typConnection As IConnectionVars, Optional bAllowMultiplesOfLimits As Boolean = False) As Boolean
        Dim bHoursAvailable As Boolean
        Dim bAlreadyComplete As Boolean
        Dim decHoursNeededForFixedQTY As Decimal

        Try
            Dim sSQL As String
            Dim sWhere As String
            Dim dvList As DataView
            Dim decQTYScheduled As Decimal = 0

            'Assume shift can be scheduled, unless found otherwise
            bViolatesWCLimits = False
            dHoursRemaining = 0
            dHoursConsumed = 0
            bContainsOtherFormula = False

            'Check available Hours (Has this shift its hours?)
            If _bUseFileWriteBuffers = False Then
                ' Database mode takes plans whose ShiftStartDate falls on the same calendar day;
                ' buffer mode filters the view on an exact ShiftStartDate match.
                sWhere = " WHERE [WorkCentreID] = " & typFMWorkCentre.WorkCentreID.ToString
                sWhere = sWhere & " AND [ShiftID] = " & typShift.ID.ToString
                sWhere = sWhere & " AND DATEDIFF(d,[ShiftStartDate]," & typConnection.dbcConnector.Date2SQL(dtOnDate) & ")=0 "

                sSQL = clsBatchCardPlan.GetSQL_VALLATRO_BatchCardPlan(typConnection, sWhere, 0)
                dvList = typConnection.dbcConnector.GetDataView(sSQL)
            Else
                If _dtvCurrentSchedules Is Nothing Then LoadBufferCurrentSchedules(typConnection)
                If _dtvCurrentSchedules Is Nothing Then Exit Try
                Dim sFilter As String = ""

                sFilter = " WorkCentreID = " & typFMWorkCentre.WorkCentreID.ToString
                sFilter = sFilter & " AND ShiftID = " & typShift.ID.ToString
                sFilter = sFilter & " AND CONVERT(ShiftStartDate,'System.DateTime') = " & typConnection.dbcConnector.Date2RowFilter(dtOnDate)

                _dtvCurrentSchedules.RowFilter = sFilter
                dvList = _dtvCurrentSchedules
            End If

            ' dFirstAvailableStartTime is raised to the latest BatchDateTime booked; Val reads an
            ' empty or null column as 0.
            If dvList.Count > 0 Then
                Dim dThisTime As DateTime
                For iCount As Integer = 0 To dvList.Count - 1
                    dThisTime = dvList(iCount)("BatchDateTime")
                    If _typBatchCard.FormulaID = dvList(iCount)("FormulaID") Then
                        decQTYScheduled += Val(dvList(iCount)("Quantity").ToString)
                    Else
                        bContainsOtherFormula = True   'Set if a completely different formula is in this shift
                    End If
                    If dFirstAvailableStartTime < dThisTime Then dFirstAvailableStartTime = dThisTime
                    dHoursConsumed += Val(dvList(iCount)("DurationHours").ToString)
                Next iCount

                ' Capacity is judged on the new quantity plus same-formula quantity already booked
                ' in this shift.
                If CheckWorkCentreCapacityLimits(typFMWorkCentre, decQTYToSchedule, decQTYScheduled, bIsThisWCFixedCapacity, decHoursNeededForFixedQTY, typConnection) = False Then
                    bHoursAvailable = False
                    bViolatesWCLimits = True
                    Exit Try
                End If
                If bAlreadyComplete Then
                    dHoursRemaining = clsShift.GetShiftWorkHours(typShift, typConnection) - dHoursConsumed - BatchTotalDuration

                    bHoursAvailable = True

                Else
                    dHoursRemaining = clsShift.GetShiftWorkHours(typShift, typConnection) - dHoursConsumed
                    ' With multiples allowed and a need that RoundNumber gives the same at one
                    ' place and at none, the shift qualifies only if nothing is booked; otherwise
                    ' the need must fit the remaining hours plus 10%.
                    If decHoursNeededForFixedQTY > 0 And bIsThisWCFixedCapacity Then 'Check this Work Centre that has a fixed capacity
                        If bAllowMultiplesOfLimits And Mod_GlobalVariables.gcmlFunction.RoundNumber(decHoursNeededForFixedQTY, 1) = Mod_GlobalVariables.gcmlFunction.RoundNumber(decHoursNeededForFixedQTY, 0) Then
                            'is this a multiple of the capacity (true)
                            bHoursAvailable = (dHoursConsumed = 0)

                            bViolatesWCLimits = False
                        Else
                            bHoursAvailable = dHoursRemaining + (_decAllowExtraAvailableTimeforFixCapWCPercent * dHoursRemaining) >= decHoursNeededForFixedQTY
                            bViolatesWCLimits = bHoursAvailable = False
                        End If
                    Else
                        ' An ordinary work centre needs just some hours left; the caller decides
                        ' whether they are enough.
                        bHoursAvailable = dHoursRemaining > 0
                    End If
                End If
            Else
                ' Empty shift: all work hours are free and an ordinary work centre always
                ' qualifies; fixed capacity follows the same rules as above.
                If CheckWorkCentreCapacityLimits(typFMWorkCentre, decQTYToSchedule, 0, bIsThisWCFixedCapacity, decHoursNeededForFixedQTY, typConnection) = False Then
                    bHoursAvailable = False
                    bViolatesWCLimits = True
                    Exit Try
                End If
                dHoursRemaining = clsShift.GetShiftWorkHours(typShift, typConnection)
                If decHoursNeededForFixedQTY > 0 And bIsThisWCFixedCapacity Then 'Check this Work Centre that has a fixed capacity
                    If bAllowMultiplesOfLimits And Mod_GlobalVariables.gcmlFunction.RoundNumber(decHoursNeededForFixedQTY, 1) = Mod_GlobalVariables.gcmlFunction.RoundNumber(decHoursNeededForFixedQTY, 0) Then
                        'is this a multiple of the capacity (true)
                        bHoursAvailable = (dHoursConsumed = 0)
                        bViolatesWCLimits = False
                    Else
                        bHoursAvailable = dHoursRemaining + (_decAllowExtraAvailableTimeforFixCapWCPercent * dHoursRemaining) >= decHoursNeededForFixedQTY
                        bViolatesWCLimits = bHoursAvailable = False
                    End If
                Else
                    bHoursAvailable = True
                End If

            End If
            ' Warns once per work-centre and shift pair when a fixed batch needs longer than the
            ' whole shift; de-duplication uses List.Contains and so depends on clsWCShift's
            ' equality.
            If GenerateWARNMessages AndAlso decHoursNeededForFixedQTY > clsShift.GetShiftWorkHours(typShift, typConnection) And bAllowMultiplesOfLimits = False Then
                Dim wcs As New clsPlanningCommon.clsWCShift(typFMWorkCentre.WorkCentreID, typShift.ID, typConnection)
                If _gltypWarn_WCFixedCapacityCannotFitShift.Contains(wcs) = False Then
                    _gltypWarn_WCFixedCapacityCannotFitShift.Add(wcs)
                    Dim sUOMID As String = typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", SearchParam_Types.ID, typFMWorkCentre.CapacityUOMID, SearchParam_SortByTypes.ID)
                    _alErrorMessages.Add(String.Format("WARN: Batch Code {0}, Fixed capacity of {1} {2} (Requires {3:n2} Hours) for Formula Code {4} in Work Centre {5} cannot fit in available Shift {6} (Available hours {7:n2})",
                                                       _typBatchCard.BatchNumber, typFMWorkCentre.MinQuantity, sUOMID, decHoursNeededForFixedQTY,
                                                       _typBatchCard.Formula.Code, typFMWorkCentre._WorkCentre.Description, typShift.Code, clsShift.GetShiftWorkHours(typShift, typConnection)) & vbNewLine)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bHoursAvailable
    End Function

    ''' <summary>
    ''' Shows a card's stored plans in a grid: the layout is set for touch-screen or desk use, then
    ''' the where clause is substituted. A zero card ID loads an empty grid through WHERE 0=1 and
    ''' returns False.
    ''' </summary>
    Public Shared Function LoadBatchScheduleToGrid(lBatchCardID As Long, grdToLoad As XtraDBGrid, bForTouchScreenDisplay As Boolean, typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = True
        Try
            Dim sWhereClause As String = ""

            InitializeGrid(grdToLoad, bForTouchScreenDisplay, typConnection)

            If lBatchCardID = 0 Then
                ListScheduleInGrid(grdToLoad, "WHERE 0=1", typConnection)
                bSuccess = False
            Else
                sWhereClause = "WHERE BatchCardID IN (" & lBatchCardID.ToString & ")"

                ListScheduleInGrid(grdToLoad, sWhereClause, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' The layout name depends on bForTouchScreenDisplay, and full-row selection is set after it
    ''' loads.
    ''' </summary>
    Private Shared Function InitializeGrid(ByRef grdToInit As XtraDBGrid, bForTouchScreenDisplay As Boolean, typConnection As IConnectionVars)
        Try

            grdToInit.BeginUpdate()
            If bForTouchScreenDisplay Then
                grdToInit.InitialiseGrid("grdTouchScreenPlanBatchCards", typConnection.dbcConnector, typConnection.chlHandler)
            Else
                grdToInit.InitialiseGrid("grdPlanBatchCards", typConnection.dbcConnector, typConnection.chlHandler)
            End If
            grdToInit.EndUpdate()
            grdToInit.SelectFullRow = True 'Special Property in DBGrid.vb 
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Replaces the %WhereClause% placeholder in the grid's SQL and refreshes; returns True even
    ''' when an error was reported.
    ''' </summary>
    Private Shared Function ListScheduleInGrid(ByRef grdToFill As XtraDBGrid, sWhereClause As String, typConnection As IConnectionVars) As Boolean
        Try
            grdToFill.SQLVariables("%WhereClause%") = sWhereClause
            grdToFill.RefreshData(False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Distance from decQTY to the nearest multiple of decDenominator, measuring remainders above
    ''' half the denominator to the next multiple. With 500: 1200 gives 200, 1490 gives 10, 1000
    ''' gives 0. A remainder of 1 or less is kept even past half, so 2.5 over 1.5 gives 1.
    ''' </summary>
    Public Shared Function GetMultipleOfDifference(decQTY As Decimal, decDenominator As Decimal, typConnection As IConnectionVars) As Decimal
        'Test how far from a multiple 
        Dim decMultiple As Decimal = decQTY Mod decDenominator
        Try
            If decMultiple > decDenominator / 2 And decMultiple > 1 Then
                decMultiple = decDenominator - decMultiple  'This will make sure it is below and just above the capacity
            End If
            decMultiple = Math.Abs(decMultiple)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return decMultiple
    End Function
    ''' <summary>
    ''' Builds a block start: the incoming date at midnight, plus the shift's start hour and minute,
    ''' plus the hours already used, with seconds and milliseconds dropped. Example: an incoming
    ''' 14:37, a shift at 06:00 and 2.5 hours used give 08:30 that day.
    ''' </summary>
    Private Function ModifyStartTime(dtIncomingStartTime As Date, typShift As cls_Shift, dHoursAfterShiftStart As Double, typConnection As IConnectionVars) As DateTime
        Dim dtResult As DateTime = dtIncomingStartTime

        Try
            dtResult = dtIncomingStartTime.AddHours(-dtResult.Hour)
            dtResult = dtResult.AddMinutes(-dtResult.Minute)
            dtResult = dtResult.AddSeconds(-dtResult.Second)
            dtResult = dtResult.AddMilliseconds(-dtResult.Millisecond)
            dtResult = dtResult.AddHours(typShift.StartTime.Hour)
            dtResult = dtResult.AddMinutes(typShift.StartTime.Minute)
            dtResult = dtResult.AddHours(dHoursAfterShiftStart)
            dtResult = dtResult.AddSeconds(-dtResult.Second)
            dtResult = dtResult.AddMilliseconds(-dtResult.Millisecond)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtResult
    End Function
    ''' <summary>
    ''' Returns True only when the two durations differ by less than 0.0001 in either direction; a
    ''' clearly smaller first value returns False.
    ''' </summary>
    Private Function IsDurationLessOrEqual(dDuration1 As Double, dDuration2 As Double, typConnection As IConnectionVars) As Boolean
        Try
            If Math.Abs(dDuration2 - dDuration1) < 0.0001 Then
                Return True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Loads stored plans into _dtvCurrentSchedules once, or again when forced. The window starts
    ''' 14 days before DatePossibleStart for master batch schedules and 1 day before otherwise, or a
    ''' month before the card's ScheduledDate without a usable start; it ends a day after
    ''' DateMustBeReady, or six months after the window start. Rows are ordered by work centre,
    ''' shift date, shift and batch time.
    ''' </summary>
    Private Function LoadBufferCurrentSchedules(typConnection As IConnectionVars, Optional bForceReload As Boolean = False) As Boolean
        Try
            If _dtvCurrentSchedules Is Nothing Or bForceReload Then
                Dim sWhere As String = ""
                Dim sbmsSQL As String = ""
                Dim dtLookFromDate As DateTime

                If ScheduleType = eBatchSchedulingType.MasterBatchSchedule Then

                    ' A start in year 1900 or later counts as usable; an earlier one is treated
                    ' like no start.
                    If DatePossibleStart.HasValue AndAlso DatePossibleStart.Value.Year >= 1900 Then
                        dtLookFromDate = DatePossibleStart.Value.Date.AddDays(-14)  'Batch Cards will not be rescheduled any earlier than this date.
                        'should be within 14 days, in reality rarely more than 2 days.
                    Else
                        dtLookFromDate = _typBatchCard.ScheduledDate.Date.AddMonths(-1)
                    End If
                Else
                    If DatePossibleStart.HasValue AndAlso DatePossibleStart.Value.Year >= 1900 Then
                        dtLookFromDate = DatePossibleStart.Value.Date.AddDays(-1)  'Batch Cards will not be rescheduled any earlier than this date.
                    Else
                        dtLookFromDate = _typBatchCard.ScheduledDate.Date.AddMonths(-1)
                    End If
                End If

                sWhere = " WHERE [ShiftStartDate] >= " & typConnection.dbcConnector.Date2SQL(dtLookFromDate)

                If DateMustBeReady Is Nothing = False Then
                    sWhere = sWhere & " AND [ShiftStartDate] <= " & typConnection.dbcConnector.Date2SQL(DateMustBeReady.Value.Date.AddDays(1))
                Else
                    sWhere = sWhere & " AND [ShiftStartDate] <= " & typConnection.dbcConnector.Date2SQL(dtLookFromDate.Date.AddMonths(6))
                End If
                ' A named target work centre limits the view to it.
                If ToWorkCentreID > 0 Then
                    sWhere = sWhere & " AND [WorkCentreID] = " & ToWorkCentreID.ToString
                End If
                sWhere = sWhere & " ORDER BY WorkCentreID,ShiftStartDate, ShiftID, BatchDateTime"

                sbmsSQL = clsBatchCardPlan.GetSQL_VALLATRO_BatchCardPlan(typConnection, sWhere, 0)

                _dtvCurrentSchedules = typConnection.dbcConnector.GetDataView(sbmsSQL)
                clsCommonFunctions.DebugWriteline(String.Format("Batch Loaded {0} Plans : {1}", _dtvCurrentSchedules.Table.Rows.Count, sWhere.ToString))
            End If
            ' True also when an existing view was kept.
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Mirrors one plan into the view. With bAddQtyToCompletions it first looks for an actual-time
    ''' row (ID -1) for the same shift, work centre, card and shift date and adds the hours and
    ''' quantity to it; otherwise a new row gets ID -1 for actual-time items or 0 for planned ones.
    ''' All other columns, including formula, status and parent card from the current card, are then
    ''' overwritten.
    ''' </summary>
    Private Function UpdateBufferCurrentSchedules(typVALLATRO_BatchCardPlan As cls_VALLATRO_BatchCardPlan, bItemIsLockedToThisSchedule As Boolean, bAddQtyToCompletions As Boolean, ByRef bMergedDetailsOnly As Boolean, typConnection As IConnectionVars) As Boolean
        Dim bAddThis As Boolean
        Try
            Dim ri_find As DataRowView = Nothing
            bMergedDetailsOnly = False
            If bAddQtyToCompletions Then
                Dim sFilter As String = ""
                sFilter = " ID = -1 "
                sFilter = sFilter & " AND ShiftID = " & typVALLATRO_BatchCardPlan.ShiftID & " "
                sFilter = sFilter & " AND WorkCentreID = " & typVALLATRO_BatchCardPlan.WorkCentreID & " "
                sFilter = sFilter & " AND BatchCardID = " & typVALLATRO_BatchCardPlan.BatchCardID & " "
                sFilter = sFilter & " AND CONVERT(ShiftStartDate,'System.DateTime') = " & typConnection.dbcConnector.Date2RowFilter(typVALLATRO_BatchCardPlan.ShiftStartDate) & " "

                _dtvCurrentSchedules.RowFilter = sFilter
                If _dtvCurrentSchedules.Count > 0 Then
                    ri_find = _dtvCurrentSchedules.Item(0)
                    bMergedDetailsOnly = True
                Else
                    bAddThis = True
                End If
                _dtvCurrentSchedules.RowFilter = ""
            Else
                bAddThis = True
            End If

            If bAddThis Then
                ' AddNew on the view creates the row, and EndEdit below adds it to the table.
                ri_find = _dtvCurrentSchedules.AddNew
                ri_find.Item("DurationHours") = typVALLATRO_BatchCardPlan.DurationHours
                ri_find.Item("Quantity") = typVALLATRO_BatchCardPlan.Quantity
                If bItemIsLockedToThisSchedule Then
                    ri_find.Item("ID") = -1
                Else
                    ri_find.Item("ID") = 0
                End If
            ElseIf ri_find Is Nothing Then
                Exit Try
            Else

                ' A null column stays null rather than taking the added value.
                If IsDBNull(ri_find.Item("DurationHours")) = False Then ri_find.Item("DurationHours") += typVALLATRO_BatchCardPlan.DurationHours
                If IsDBNull(ri_find.Item("Quantity")) = False Then ri_find.Item("Quantity") += typVALLATRO_BatchCardPlan.Quantity

            End If
            ri_find.Item("BatchPlanHeaderID") = typVALLATRO_BatchCardPlan.BatchPlanHeaderID
            ri_find.Item("WarehouseID") = typVALLATRO_BatchCardPlan.WarehouseID
            ri_find.Item("TopMostMasterBatchID") = typVALLATRO_BatchCardPlan.TopMostMasterBatchID
            ri_find.Item("DependencyDepth") = typVALLATRO_BatchCardPlan.DependencyDepth
            ri_find.Item("BatchCardID") = typVALLATRO_BatchCardPlan.BatchCardID

            ri_find.Item("WorkCentreID") = typVALLATRO_BatchCardPlan.WorkCentreID
            ri_find.Item("ShiftID") = typVALLATRO_BatchCardPlan.ShiftID
            ri_find.Item("BatchDateTime") = typVALLATRO_BatchCardPlan.BatchDateTime
            ri_find.Item("ShiftStartDate") = typVALLATRO_BatchCardPlan.ShiftStartDate
            ri_find.Item("UOMID") = typVALLATRO_BatchCardPlan.UOMID

            ri_find.Item("FormulaID") = _typBatchCard.FormulaID
            ri_find.Item("StatusID") = _typBatchCard.StatusID
            ri_find.Item("ParentBatchCardID") = _typBatchCard.ParentBatchCardID

            ri_find.EndEdit()

            ' AcceptChanges marks every row in the table unchanged, so RowState no longer marks
            ' new or edited rows; their ID of 0 or -1 remains.
            _dtvCurrentSchedules.Table.AcceptChanges()
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Looks for consecutive shifts on the default work centre able to hold PrepareForQuantity, and
    ''' moves DatePossibleStart and DateShiftCanStart to the first of them when found. Runs only
    ''' when that quantity exceeds BatchTotalQuantity and contiguity is kept, stops at
    ''' DateMustBeReady or a fixed-capacity violation, and only warns on failure, returning True
    ''' either way.
    ''' </summary>
    Private Function ProcessPreparation(typConnection As IConnectionVars) As Boolean

        Dim bSuccess As Boolean = True
        Dim dAvailableHours As Double
        Dim dHoursNeeded As Double
        Dim dtFoundDate As Date
        Dim bFixedCapacityWC As Boolean
        Dim bViolatesCapacityLimits As Boolean
        Dim bContainsOtherFormulaOrBCs As Boolean
        Try
            If PrepareForQuantity > BatchTotalQuantity And _bOptionKeepProductContiguous = True Then
                Dim dtStart As Date = DatePossibleStart

                Dim typShift As New cls_Shift
                Dim typStartingShift As New cls_Shift
                Dim bPrepared As Boolean = False
                Dim bContinueSearch As Boolean = False
                Dim lShiftCounter As Long = 0
                Dim decQTYToPrepare As Decimal = PrepareForQuantity
                Dim typWC As cls_MFG_WorkCentre = _typDefFMWorkCentre._WorkCentre
                Dim dtFirstShiftDate As Date = dtStart
                If DateMustBeReady Is Nothing = False Then
                    bContinueSearch = dtStart < DateMustBeReady
                Else
                    bContinueSearch = True
                End If
                ' Each round takes the next available shift from dtStart, which
                ' FindNextAvailableShift moves forward.
                Do While bContinueSearch AndAlso bPrepared = False

                    If FindNextAvailableShift(dtStart, typWC, typConnection, typShift) Then
                        If lShiftCounter = 0 Then
                            dtFirstShiftDate = dtStart
                        End If
                        ' Multiples of fixed capacity are allowed here, so an empty fixed-capacity
                        ' shift qualifies.
                        Dim bOK As Boolean = GetAvailableTimeInShift(dtStart, _typDefFMWorkCentre, typShift, dAvailableHours,
                                                   dHoursNeeded, dtFoundDate, decQTYToPrepare, bFixedCapacityWC,
                                                   bViolatesCapacityLimits, bContainsOtherFormulaOrBCs, typConnection, True)
                        Dim decAvailableQTY As Decimal
                        ' A fixed-capacity shift is credited with MaxQuantity, any other with free
                        ' hours times the rate.
                        If bFixedCapacityWC Then
                            decAvailableQTY = _typDefFMWorkCentre.MaxQuantity
                        Else
                            decAvailableQTY = dAvailableHours * _decUsing_UnitsPerHour
                        End If

                        ' A shift joins the run when it has time and holds no other formula, or
                        ' starts the run, or alone finishes the need; otherwise the run restarts
                        ' from the full quantity. Example: 9000 at 1500 Uph with 4 free hours a
                        ' shift (6000) leaves 3000 after the first shift and finishes in the
                        ' second.
                        If bOK And (bContainsOtherFormulaOrBCs = False _
                               Or lShiftCounter = 0 Or decQTYToPrepare - decAvailableQTY < 0) Then
                            decQTYToPrepare = decQTYToPrepare - decAvailableQTY
                            lShiftCounter = lShiftCounter + 1

                            If decQTYToPrepare <= 0 Then
                                bSuccess = True

                                bPrepared = True
                                DatePossibleStart = dtFirstShiftDate
                                DateShiftCanStart = dtFirstShiftDate
                            End If
                        Else
                            decQTYToPrepare = PrepareForQuantity  'reset the quantity required for this product x number of hours
                            lShiftCounter = 0
                        End If
                    End If
                    If DateMustBeReady Is Nothing = False Then
                        bContinueSearch = dtStart < DateMustBeReady
                    Else
                        bContinueSearch = True
                    End If
                    ' A fixed-capacity violation ends the search.
                    If bViolatesCapacityLimits And bFixedCapacityWC Then
                        bContinueSearch = False  'division is complete for Fixed Capacity WC
                    End If
                    ' The run's first shift is kept for the WARN below.
                    If lShiftCounter = 1 And bContinueSearch Then
                        typStartingShift = typShift.Clone
                    End If

                Loop
                ' Failure leaves the dates unchanged.
                If bPrepared = False Then
                    If GenerateWARNMessages Then

                        AddUniqueMessage(String.Format("WARN: Cannot find {0:n2} hours in continuous Shifts in Work Centre {1} for Formula {2} between dates {3:D} - {4:D}", PrepareForDuration, typWC.Code, _typBatchCard.Formula.Code, DatePossibleStart, DateMustBeReady) & vbNewLine, typConnection)
                        AddUniqueMessage(String.Format("WARN: Allowing multiple Formula in Shifts for Formula {0}, Total quantity {1}", _typBatchCard.Formula.Code, PrepareForQuantity) & vbNewLine, typConnection)
                    End If

                ElseIf lShiftCounter > 1 Then  'The first shift always is USED
                    If GenerateWARNMessages Then
                        AddUniqueMessage(String.Format("WARN: Using {0:n2} continuous hours in Work Centre {1} for Formula {2} between dates {3:D} Shift {4} - {5:D} Shift {6}", PrepareForDuration, typWC.Code, _typBatchCard.Formula.Code, dtFirstShiftDate, typStartingShift.Code, dtStart, typShift.Code) & vbNewLine, typConnection)
                    End If
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Per-card cache of completions by shift: a card is read from clsBatchCardCompletion once and
    ''' the same DataSet is returned afterwards, which is why the reconciliation copies it before
    ''' changing rows.
    ''' </summary>
    Private Function GetBatchCardCompletions(lBatchCardID As Long, typConnection As IConnectionVars) As DataSet
        Dim dsCompletions As New DataSet
        Try
            If _sdBuffer_CompletionsByShift Is Nothing Then
                _sdBuffer_CompletionsByShift = New SortedDictionary(Of Long, DataSet)
            End If

            If _sdBuffer_CompletionsByShift.Keys.Contains(lBatchCardID) Then
                dsCompletions = _sdBuffer_CompletionsByShift(lBatchCardID)
            Else
                dsCompletions = clsBatchCardCompletion.GetBatchCardCompletionsByShift(lBatchCardID, True, False, typConnection)
                _sdBuffer_CompletionsByShift.Add(lBatchCardID, dsCompletions)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dsCompletions
    End Function
    ''' <summary>
    ''' Finds a qualifying shift of the work centre relative to dtDateToExamine, sets typShift to a
    ''' clone dated on the chosen day (its end on the next day for shifts over midnight), moves
    ''' dtDateToExamine to its start and returns True. A shift qualifies when it is preferred, or
    ''' bPreferredShiftsOnly is False, runs on that weekday, and IsDayUnavailable returns True.
    ''' bFindTHISShiftOnly picks the shift the time falls in; otherwise the next strictly later one,
    ''' stepping to following days as needed.
    ''' </summary>
    Private Function FindNextAvailableShift(ByRef dtDateToExamine As Date, ByRef typInWorkCentre As cls_MFG_WorkCentre, typConnection As IConnectionVars, Optional ByRef typShift As cls_Shift = Nothing, Optional bFindTHISShiftOnly As Boolean = False, Optional bPreferredShiftsOnly As Boolean = True) As Boolean
        Dim bFound As Boolean = False
        Dim lHistoricalUnavailableDateID As Long
        Try

            'Assume that the date to examine is the earliest date that the batch can be examined
            Dim bFoundShiftOnDay As Boolean
            Dim bFoundNext As Boolean
            Dim typLoopShift As New cls_Shift
            Dim lInitialDayDifference As Long = 0
            Dim lInitialDayPreviousDifference As Long = 0
            Dim lPreviousDayDifference As Long = 0
            Dim lThisShiftID As Long = 0
            Dim lInitalShiftID As Long = 0
            Dim lPreviousShiftID As Long = 0
            Dim bLoopingForInitialDay As Boolean
            Dim dtOriginalDateToExamine As Date

            bFoundShiftOnDay = False
            bFoundNext = False
            bLoopingForInitialDay = False
            dtOriginalDateToExamine = dtDateToExamine

            ' With no qualifying preference at all it returns False at once with the date
            ' untouched, since the loop below could never find a shift.
            If typInWorkCentre.PreferredShifts.Any(Function(w) bPreferredShiftsOnly = False OrElse w.Preference > 0) = False Then Exit Try
            'THIS WILL GET THE NEXT AVAILABLE shift in the Work Centre.
            Do While bFoundShiftOnDay = False And (bFindTHISShiftOnly = False Or
                                         bFindTHISShiftOnly = True And bFoundNext = False)
                For Each wcsThis As cls_MFG_WorkCentreShift In typInWorkCentre.PreferredShifts

                    typLoopShift = _Buffer_Shifts(wcsThis.ShiftID).Clone

                    'Is this known as a Historic Date (historic date is a unavailable date before today
                    If (bPreferredShiftsOnly = False Or wcsThis.Preference > 0) And clsShift.DoesShiftRunOnDayOfWeek(typLoopShift, dtDateToExamine, typConnection, False) AndAlso IsDayUnavailable(dtDateToExamine, _typBatchCard.WarehouseID, wcsThis.WorkCentreID, typLoopShift, typConnection, lHistoricalUnavailableDateID) Then
                        ' Minutes between the shift's start and the examined time of day; negative
                        ' means the shift started earlier that day.
                        Dim tsThisTimeDifference As TimeSpan = CDate(typLoopShift.StartTime).TimeOfDay.Subtract(dtDateToExamine.TimeOfDay)  'CloseDate is the date being passed from the Last shift

                        'Find the shift that follows the one just found
                        'Examine each Shift in this Work Centre to see if it is the shift starting closest after the Batch Card can begin
                        'Working in MINUTES
                        If tsThisTimeDifference.TotalMinutes > 0 And (tsThisTimeDifference.TotalMinutes < lInitialDayDifference Or lInitialDayDifference = 0) Then
                            'Find the Shift that follows this date/time of the Batch Card
                            lInitialDayDifference = tsThisTimeDifference.TotalMinutes
                            ' Smallest strictly positive difference wins, so a shift starting
                            ' exactly at the examined time is not taken here. With shifts at
                            ' 06:00, 14:00 and 22:00 and a 10:00 time, 14:00 (240 minutes) is
                            ' chosen.
                            lInitalShiftID = wcsThis.ShiftID
                            bFoundShiftOnDay = True
                        End If
                        'For Dates (not times) Find the Day AFTER the batch card earliest start
                        'Find the Dates that are closer after the earliest start time of batch card

                        If bLoopingForInitialDay = False Then

                            ' First day only: at midnight the earliest shift of the day is
                            ' remembered; at any other time the latest shift starting at or before
                            ' it, 06:00 (-240) in the example.
                            If dtDateToExamine.TimeOfDay.Ticks = 0 Then
                                If tsThisTimeDifference.TotalMinutes >= 0 And (tsThisTimeDifference.TotalMinutes < lInitialDayPreviousDifference Or
                                                                 lInitialDayPreviousDifference = 0) Then
                                    'Find the Shift that follows this date/time of the Batch Card
                                    lInitialDayPreviousDifference = tsThisTimeDifference.TotalMinutes
                                    lPreviousShiftID = wcsThis.ShiftID
                                    bFoundNext = True
                                End If
                            Else   'New approach for searching Backwards

                                If tsThisTimeDifference.TotalMinutes <= 0 And (tsThisTimeDifference.TotalMinutes > lInitialDayPreviousDifference Or
                                                                 lInitialDayPreviousDifference = 0 And bFoundNext = False) Then
                                    'Find the Shift that follows this date/time of the Batch Card
                                    lInitialDayPreviousDifference = tsThisTimeDifference.TotalMinutes
                                    lPreviousShiftID = wcsThis.ShiftID
                                    bFoundNext = True
                                End If

                            End If
                            ' Also tracks the shift closest in either direction, earlier list
                            ' entries winning ties; in the example 06:00 and 14:00 tie at 240 and
                            ' 06:00 is kept.
                            If lPreviousDayDifference > Math.Abs(tsThisTimeDifference.TotalMinutes) Or lPreviousDayDifference = 0 Then
                                lThisShiftID = wcsThis.ShiftID
                                lPreviousDayDifference = Math.Abs(tsThisTimeDifference.TotalMinutes)
                            End If

                        End If

                    End If
                Next
                ' No later shift on this day: move to midnight of the next day and search again
                ' without the first-day bookkeeping.
                If bFoundShiftOnDay = False Then
                    'and the Day
                    dtDateToExamine = dtDateToExamine.Date.AddDays(1)
                    lInitialDayDifference = 0
                    bLoopingForInitialDay = True
                End If

            Loop

            'Change the DateTime to be equal to the first shift that starts after the Time of the Batch Card.
            'Time could start after the time because the Work Centre has not some shifts available to run that time or
            'that the Shift has already been scheduled to run to other Batch Cards.
            'THIS ROUTINE WILL GET THE SHIFT THAT :
            ' (1) IF BEFORE THE SHIFT with the next shift after the earliest DATE (below)
            ' (2) The NEXT SHIFT AFTER DATE  If there are no shifts on that day
            '  Before the batch card ORDER DATE with preference
            ' (3) ADJUST THE DATE and ALWAYS MAKE THE EARLIEST SHIFT ON A FUTURE DAY
            ' (2) Then the earliest DATE with the shift CLOSEST in time (but always before the batch card
            If bFindTHISShiftOnly Then
                ' The closest shift is used only when strictly closer than the at-or-before shift,
                ' else the at-or-before one, so the example returns 06:00 on the original day.
                ' With no at-or-before shift the closest is used, and with neither the result is
                ' False.
                If bFoundNext Then   'THE SHIFT THAT IS LATER BUT ON THE SAME DAY
                    If lPreviousDayDifference < Math.Abs(lInitialDayPreviousDifference) And lThisShiftID > 0 Then
                        typShift = _Buffer_Shifts(lThisShiftID).Clone
                        typShift.StartTime = dtOriginalDateToExamine.Date.AddTicks(typShift.StartTime.TimeOfDay.Ticks)
                        If typShift.RunsOverMidnight Then
                            typShift.EndTime = dtOriginalDateToExamine.Date.AddDays(1).AddTicks(typShift.EndTime.TimeOfDay.Ticks)
                        Else
                            typShift.EndTime = dtOriginalDateToExamine.Date.AddTicks(typShift.EndTime.TimeOfDay.Ticks)
                        End If
                        dtDateToExamine = dtOriginalDateToExamine.Date.AddTicks(typShift.StartTime.TimeOfDay.Ticks)
                        bFound = True
                    Else
                        typShift = _Buffer_Shifts(lPreviousShiftID).Clone
                        typShift.StartTime = dtOriginalDateToExamine.Date.AddTicks(typShift.StartTime.TimeOfDay.Ticks)
                        If typShift.RunsOverMidnight Then
                            typShift.EndTime = dtOriginalDateToExamine.Date.AddDays(1).AddTicks(typShift.EndTime.TimeOfDay.Ticks)
                        Else
                            typShift.EndTime = dtOriginalDateToExamine.Date.AddTicks(typShift.EndTime.TimeOfDay.Ticks)
                        End If
                        dtDateToExamine = dtOriginalDateToExamine.Date.AddTicks(typShift.StartTime.TimeOfDay.Ticks)
                        bFound = True
                    End If
                Else
                    If lThisShiftID > 0 Then
                        ' THE SHIFT BEFORE THE EARLIEST DATE - which no shift on that date
                        typShift = _Buffer_Shifts(lThisShiftID).Clone
                        typShift.StartTime = dtOriginalDateToExamine.Date.AddTicks(typShift.StartTime.TimeOfDay.Ticks)
                        If typShift.RunsOverMidnight Then
                            typShift.EndTime = dtOriginalDateToExamine.Date.AddDays(1).AddTicks(typShift.EndTime.TimeOfDay.Ticks)
                        Else
                            typShift.EndTime = dtOriginalDateToExamine.Date.AddTicks(typShift.EndTime.TimeOfDay.Ticks)
                        End If
                        dtDateToExamine = dtOriginalDateToExamine.Date.AddTicks(typShift.StartTime.TimeOfDay.Ticks)
                        bFound = True
                    Else
                        bFound = False
                    End If
                End If
            Else
                ' This loop ends only after finding a later shift, on the original or a later day,
                ' and that shift is returned.
                If bFoundShiftOnDay Then
                    typShift = _Buffer_Shifts(lInitalShiftID).Clone
                    typShift.StartTime = dtDateToExamine.Date.AddTicks(typShift.StartTime.TimeOfDay.Ticks)
                    If typShift.RunsOverMidnight Then
                        typShift.EndTime = dtDateToExamine.Date.AddDays(1).AddTicks(typShift.EndTime.TimeOfDay.Ticks)
                    Else
                        typShift.EndTime = dtDateToExamine.Date.AddTicks(typShift.EndTime.TimeOfDay.Ticks)
                    End If
                    dtDateToExamine = dtDateToExamine.Date.AddTicks(typShift.StartTime.TimeOfDay.Ticks)
                    bFound = True
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bFound
    End Function
    ''' <summary>
    ''' Same structure as FindNextAvailableShift with the comparisons reversed and days stepping
    ''' backwards, and without its early exit for work centres lacking a positive preference.
    ''' </summary>
    Private Function FindPreviousAvailableShift(ByRef dtDateToExamine As Date, ByRef typInWorkCentre As cls_MFG_WorkCentre, typConnection As IConnectionVars, Optional ByRef typShift As cls_Shift = Nothing, Optional bFindTHISShiftOnly As Boolean = False, Optional bPreferredShiftsOnly As Boolean = True) As Boolean
        Dim bFound As Boolean = False
        Dim lHistoricalUnavailableDateID As Long
        Try

            'Assume that the date to examine is the earliest date that the batch can be examined
            Dim bFoundShiftOnDay As Boolean
            Dim bFoundNext As Boolean
            Dim typLoopShift As New cls_Shift
            Dim lInitialDayDifference As Long = 0
            Dim lInitialDayPreviousDifference As Long = 0
            Dim lPreviousDayDifference As Long = 0
            Dim lThisShiftID As Long = 0
            Dim lInitalShiftID As Long = 0
            Dim lPreviousShiftID As Long = 0
            Dim bLoopingForInitialDay As Boolean
            Dim dtOriginalDateToExamine As Date

            bFoundShiftOnDay = False
            bFoundNext = False
            bLoopingForInitialDay = False
            dtOriginalDateToExamine = dtDateToExamine

            'THIS WILL GET THE PREVIOUS AVAILABLE shift in the Work Centre.
            Do While bFoundShiftOnDay = False And (bFindTHISShiftOnly = False Or
                                         bFindTHISShiftOnly = True And bFoundNext = False)
                For Each wcsThis As cls_MFG_WorkCentreShift In typInWorkCentre.PreferredShifts

                    typLoopShift = _Buffer_Shifts(wcsThis.ShiftID).Clone

                    'Is this known as a Historic Date (historic date is a unavailable date before today
                    If (bPreferredShiftsOnly = False Or wcsThis.Preference > 0) And clsShift.DoesShiftRunOnDayOfWeek(typLoopShift, dtDateToExamine, typConnection, False) AndAlso IsDayUnavailable(dtDateToExamine, _typBatchCard.WarehouseID, wcsThis.WorkCentreID, typLoopShift, typConnection, lHistoricalUnavailableDateID) Then
                        Dim tsThisTimeDifference As TimeSpan = CDate(typLoopShift.StartTime).TimeOfDay.Subtract(dtDateToExamine.TimeOfDay)  'CloseDate is the date being passed from the Last shift

                        'Working in MINUTES
                        If tsThisTimeDifference.TotalMinutes > 0 And (tsThisTimeDifference.TotalMinutes > lInitialDayDifference Or lInitialDayDifference = 0) Then
                            'Find the Shift before this date/time of the Batch Card
                            lInitialDayDifference = tsThisTimeDifference.TotalMinutes
                            ' A day has a match when some shift starts strictly after the examined
                            ' time, and the largest such difference wins; days without one are
                            ' stepped back from. With shifts at 06:00, 14:00 and 22:00 and a 10:00
                            ' time, 22:00 (720 minutes) on that day is chosen.
                            lInitalShiftID = wcsThis.ShiftID
                            bFoundShiftOnDay = True
                        End If
                        'For Dates (not times) Find the Day before the batch card earliest start
                        'Find the Dates that are closer (to the previous shift) than the earliest start time of batch card

                        If bLoopingForInitialDay = False Then

                            ' First day only: at midnight no difference is negative, so nothing is
                            ' recorded; at other times the smallest positive difference is kept,
                            ' 14:00 in the example.
                            If dtDateToExamine.TimeOfDay.Ticks = 0 Then
                                If tsThisTimeDifference.TotalMinutes < 0 And (tsThisTimeDifference.TotalMinutes >= lInitialDayPreviousDifference Or
                                                                 lInitialDayPreviousDifference = 0) Then
                                    lInitialDayPreviousDifference = tsThisTimeDifference.TotalMinutes
                                    lPreviousShiftID = wcsThis.ShiftID
                                    bFoundNext = True
                                End If
                            Else   'New approach for searching Backwards
                                'Previous time difference between the batch card start time and the shift start time on this date is actually a + Time
                                If tsThisTimeDifference.TotalMinutes > 0 And (tsThisTimeDifference.TotalMinutes <= lInitialDayPreviousDifference Or
                                                                 lInitialDayPreviousDifference = 0 And bFoundNext = False) Then
                                    lInitialDayPreviousDifference = tsThisTimeDifference.TotalMinutes
                                    lPreviousShiftID = wcsThis.ShiftID
                                    bFoundNext = True
                                End If

                            End If
                            ' Tracks the shift farthest in either direction, later list entries
                            ' winning ties; 22:00 in the example.
                            If lPreviousDayDifference <= Math.Abs(tsThisTimeDifference.TotalMinutes) Or lPreviousDayDifference = 0 Then
                                lThisShiftID = wcsThis.ShiftID
                                lPreviousDayDifference = Math.Abs(tsThisTimeDifference.TotalMinutes)
                            End If

                        End If

                    End If
                Next
                ' No later-starting shift on this day: step back to midnight of the previous day.
                If bFoundShiftOnDay = False Then
                    'and the Day
                    dtDateToExamine = dtDateToExamine.Date.AddDays(-1)
                    lInitialDayDifference = 0
                    bLoopingForInitialDay = True
                End If

            Loop

            ' With bFindTHISShiftOnly the example returns 14:00, because 720 is not below 240.
            If bFindTHISShiftOnly Then
                If bFoundNext Then
                    If lPreviousDayDifference < Math.Abs(lInitialDayPreviousDifference) And lThisShiftID > 0 Then
                        typShift = _Buffer_Shifts(lThisShiftID).Clone
                        typShift.StartTime = dtOriginalDateToExamine.Date.AddTicks(typShift.StartTime.TimeOfDay.Ticks)
                        If typShift.RunsOverMidnight Then
                            typShift.EndTime = dtOriginalDateToExamine.Date.AddDays(1).AddTicks(typShift.EndTime.TimeOfDay.Ticks)
                        Else
                            typShift.EndTime = dtOriginalDateToExamine.Date.AddTicks(typShift.EndTime.TimeOfDay.Ticks)
                        End If
                        dtDateToExamine = dtOriginalDateToExamine.Date.AddTicks(typShift.StartTime.TimeOfDay.Ticks)
                        bFound = True
                    Else
                        typShift = _Buffer_Shifts(lPreviousShiftID).Clone
                        typShift.StartTime = dtOriginalDateToExamine.Date.AddTicks(typShift.StartTime.TimeOfDay.Ticks)
                        If typShift.RunsOverMidnight Then
                            typShift.EndTime = dtOriginalDateToExamine.Date.AddDays(1).AddTicks(typShift.EndTime.TimeOfDay.Ticks)
                        Else
                            typShift.EndTime = dtOriginalDateToExamine.Date.AddTicks(typShift.EndTime.TimeOfDay.Ticks)
                        End If
                        dtDateToExamine = dtOriginalDateToExamine.Date.AddTicks(typShift.StartTime.TimeOfDay.Ticks)
                        bFound = True
                    End If
                Else
                    If lThisShiftID > 0 Then
                        typShift = _Buffer_Shifts(lThisShiftID).Clone
                        typShift.StartTime = dtOriginalDateToExamine.Date.AddTicks(typShift.StartTime.TimeOfDay.Ticks)
                        If typShift.RunsOverMidnight Then
                            typShift.EndTime = dtOriginalDateToExamine.Date.AddDays(1).AddTicks(typShift.EndTime.TimeOfDay.Ticks)
                        Else
                            typShift.EndTime = dtOriginalDateToExamine.Date.AddTicks(typShift.EndTime.TimeOfDay.Ticks)
                        End If
                        dtDateToExamine = dtOriginalDateToExamine.Date.AddTicks(typShift.StartTime.TimeOfDay.Ticks)
                        bFound = True
                    Else
                        bFound = False
                    End If
                End If
            Else
                If bFoundShiftOnDay Then
                    typShift = _Buffer_Shifts(lInitalShiftID).Clone
                    typShift.StartTime = dtDateToExamine.Date.AddTicks(typShift.StartTime.TimeOfDay.Ticks)
                    If typShift.RunsOverMidnight Then
                        typShift.EndTime = dtDateToExamine.Date.AddDays(1).AddTicks(typShift.EndTime.TimeOfDay.Ticks)
                    Else
                        typShift.EndTime = dtDateToExamine.Date.AddTicks(typShift.EndTime.TimeOfDay.Ticks)
                    End If
                    dtDateToExamine = dtDateToExamine.Date.AddTicks(typShift.StartTime.TimeOfDay.Ticks)
                    bFound = True
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bFound
    End Function
    ''' <summary>
    ''' Refines the forced start within the ToShiftID shift at DatePossibleStart on the default work
    ''' centre. View rows there that are not in the plan buffer mean other work is booked; when they
    ''' leave room, dtBestStart moves past them, otherwise it stays at DatePossibleStart after a
    ''' backwards look for an earlier shift. Needs _Buffer_BatchCardPlan set and ToShiftID in
    ''' _Buffer_Shifts.
    ''' </summary>
    Private Function DetermineExactStartingTime(ByRef dtBestStart As Date, typConnection As IConnectionVars)
        Try
            Dim dtInitialStartingDate As Date = DatePossibleStart
            Dim typCurrentWorkCentre As cls_MFG_WorkCentre = _typDefFMWorkCentre._WorkCentre.Clone
            Dim typCurrentStartShift As cls_Shift = _Buffer_Shifts(ToShiftID).Clone
            Dim sFilter As String = ""
            Dim bIsStartOfDay As Boolean = True
            Dim llExistingFormula As New List(Of Long)
            Dim llLeftOverFormula As New List(Of Long)
            Dim decHoursUsedInPreceedingShift As Decimal = 0
            dtBestStart = dtInitialStartingDate

            sFilter = " WorkCentreID = " & typCurrentWorkCentre.ID.ToString
            sFilter = sFilter & " AND ShiftID = " & typCurrentStartShift.ID.ToString
            sFilter = sFilter & " AND CONVERT(ShiftStartDate,'System.DateTime') = " & typConnection.dbcConnector.Date2RowFilter(dtInitialStartingDate)

            _dtvCurrentSchedules.RowFilter = sFilter

            'Foreach row in the buffer_currentschedules or current batch card plan schedule select formula ID
            For Each rowThis As DataRowView In _dtvCurrentSchedules
                ' Rows whose ID matches a buffered plan belong to the cards being placed and are
                ' ignored; the booked hours kept are the last other row's DurationHours in view
                ' order.
                If (From x As cls_VALLATRO_BatchCardPlan In _Buffer_BatchCardPlan.Values.ToList Where x.ID = rowThis.Item("ID")).Count <= 0 Then
                    'only include the OTHER batch card plans (that are not the current one in the buffer)
                    bIsStartOfDay = False
                    decHoursUsedInPreceedingShift = rowThis.Item("DurationHours")
                    If llExistingFormula.Contains(rowThis.Item("FormulaID")) = False Then
                        llExistingFormula.Add(rowThis.Item("FormulaID"))
                    End If
                End If
            Next
            _dtvCurrentSchedules.RowFilter = ""

            ' Room test: booked hours must be under the shift's auto-schedule hours less one. With
            ' 840 minutes (14 hours) and 5 booked hours, the start becomes DatePossibleStart plus
            ' 5 hours; with no other rows the start stays as given.
            If bIsStartOfDay Then
                Exit Try
            Else 'The Formula ID is found on another batch card in this Work Centre, shift and this date

                'is there any unused amount of time in the preceding shift
                If decHoursUsedInPreceedingShift < (typCurrentStartShift.AutoScheduleMinutes / 60) - 1 Then
                    'Can all the batch card info be fitted after the currently scheduled batches in the same shift
                    dtBestStart = dtInitialStartingDate.AddHours(decHoursUsedInPreceedingShift)
                    Exit Try
                Else
                    ' The backwards look moves only the local date and shift; dtBestStart keeps
                    ' DatePossibleStart.
                    clsCommonFunctions.DebugWriteline("Looking backwards from " & dtInitialStartingDate.ToShortDateString & " Shift " & typCurrentStartShift.Code)
                    If FindPreviousAvailableShift(dtInitialStartingDate, typCurrentWorkCentre, typConnection, typCurrentStartShift) Then
                        clsCommonFunctions.DebugWriteline("Found " & dtInitialStartingDate.ToShortDateString & " Shift " & typCurrentStartShift.Code)
                        'Has the found shift come back with significantly lower availability and still UNUSED for most of the day
                        ' and have the batch been fitted AFTER the other Formula AND Batch Cards in this Work Centre
                    End If
                End If
                ' Formula IDs from the first pass that also appear in the shift now held are
                ' gathered into llLeftOverFormula.
                sFilter = " WorkCentreID = " & typCurrentWorkCentre.ID.ToString
                sFilter = sFilter & " AND ShiftID = " & typCurrentStartShift.ID.ToString
                sFilter = sFilter & " AND CONVERT(ShiftStartDate,'System.DateTime') = " & typConnection.dbcConnector.Date2RowFilter(dtInitialStartingDate)

                _dtvCurrentSchedules.RowFilter = sFilter
                llLeftOverFormula.Clear()
                For Each rowThis As DataRowView In _dtvCurrentSchedules

                    If llExistingFormula.Contains(rowThis.Item("FormulaID")) AndAlso
                        llLeftOverFormula.Contains(rowThis.Item("FormulaID")) = False Then
                        ' Get a collection of ALL formula IDs that are not in the Batch Card Plan buffer but appear (other Batch Cards) within the shift that was just found
                        llLeftOverFormula.Add(rowThis.Item("FormulaID"))
                    End If
                Next
                _dtvCurrentSchedules.RowFilter = ""
                'If count of the first list is ZERO then the batch cards in this shift do not relate to the same formula (different product as) the batch be scheduled

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Collects stored plans that overlap the newly placed range and moves them later. From the
    ''' shift holding dtResultStart it walks shifts of the default work centre, gathering rows with
    ''' a positive ID, so rows added in this run (ID 0 or -1) are left out. The walk goes past
    ''' dtResultEnd while each shift still has such rows. Rows found are handed to a
    ''' clsBatchesToMove aimed at the shift holding dtResultEnd and moved; the result says whether
    ''' any were.
    ''' </summary>
    Private Function AnyCurrentItemsDisplaced(dtResultStart As Date, dtResultEnd As Date, typConnection As IConnectionVars) As Boolean
        Dim bDisplaced As Boolean = False
        Try
            Dim sFilter As String = ""
            Dim typNextShift As New cls_Shift
            Dim typWorkCentres As cls_MFG_WorkCentre = _typDefFMWorkCentre._WorkCentre.Clone
            Dim dtNextShiftStart As Date = dtResultStart
            Dim bFinishCheck As Boolean = False
            Dim typMovingBatches As New clsPlanMoveScheduledItems.clsBatchesToMove(eBatchSchedulingContents.FirstShiftOnly, typConnection)
            ' OverDueAllowed is passed as bPreferredShiftsOnly: when set, only positive-preference
            ' shifts are walked; when clear, every shift of the centre is.
            Dim bOverdue As Boolean = IsFlagSet(eBatchSchedulingFlags.OverDueAllowed, typConnection)

            If FindNextAvailableShift(dtNextShiftStart, typWorkCentres, typConnection, typNextShift, True, bOverdue) Then
                Do
                    sFilter = " WorkCentreID = " & typWorkCentres.ID
                    sFilter = sFilter & " AND ShiftID = " & typNextShift.ID
                    sFilter = sFilter & " AND CONVERT(ShiftStartDate,'System.DateTime') = " & typConnection.dbcConnector.Date2RowFilter(typNextShift.StartTime)
                    sFilter = sFilter & " AND ID > 0 "

                    _dtvCurrentSchedules.RowFilter = sFilter
                    ' Set before the rows are read; any row found clears it, so the walk stops at
                    ' the first empty shift starting after dtResultEnd.
                    bFinishCheck = typNextShift.StartTime > dtResultEnd 'Finish checking for new assignments when the WC and Shift is full one shift beyond the amount needed (DB shifts and others)
                    For Each rowThis As DataRowView In _dtvCurrentSchedules
                        Dim typBatchLoopcheck As New cls_VALLATRO_BatchCardPlan
                        typMovingBatches.AddRowToBatchDetails(rowThis, True, typConnection)
                        bDisplaced = True
                        bFinishCheck = False
                    Next
                    _dtvCurrentSchedules.RowFilter = ""
                    FindNextAvailableShift(dtNextShiftStart, typWorkCentres, typConnection, typNextShift, , bOverdue)
                Loop Until bFinishCheck
                If bDisplaced Then
                    FindNextAvailableShift(dtResultEnd, typWorkCentres, typConnection, typNextShift, True, bOverdue)
                    typMovingBatches.ToDate = typNextShift.StartTime
                    typMovingBatches.ToWorkCentreID = ToWorkCentreID
                    typMovingBatches.ToShiftID = typNextShift.ID
                    typMovingBatches.ScheduleType = ScheduleType
                    typMovingBatches.ScheduleFlags = ScheduleFlags
                    typMovingBatches.MoveAllBatches(typConnection, True)

                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bDisplaced
    End Function
    ''' <summary>
    ''' Places each card into consecutive shifts of the default work centre from dtResultStart,
    ''' filling the ToShiftID shift first. Cards come from the plan buffer grouped by card in
    ''' card-ID order, or from the batch card buffer with their uncompleted quantity. Each shift
    ''' takes what its usable hours allow at the card's rate and the rest moves to the next
    ''' available shift; the next card continues where the last ended, and dtResultEnd returns that
    ''' end.
    ''' </summary>
    Private Function FillChosenShiftsWithSelection(ByRef dtResultStart As Date, ByRef dtResultEnd As Date, typConnection As IConnectionVars)
        Try
            Dim dtBestStartDateToUse As Date = DatePossibleStart
            Dim dtSearchDateTime As Date
            Dim typWorkCentres As cls_MFG_WorkCentre = _typDefFMWorkCentre._WorkCentre.Clone
            Dim typFirstShift As cls_Shift = _Buffer_Shifts(ToShiftID).Clone
            Dim ldBatchCards As List(Of cls_VALLATRO_BatchCardPlan) = (From x In _Buffer_BatchCardPlan.Values Order By x.BatchCardID).ToList
            Dim llMoveBatches As New List(Of MoveBatches)
            Dim decUsingLeftOverHours As Decimal = 0
            Dim bOverDueAllowed As Boolean = IsFlagSet(eBatchSchedulingFlags.OverDueAllowed, typConnection)
            Dim typBatchTotal As New MoveBatches

            'Determine the first Start Date and Shift
            For Each bcpThis As cls_VALLATRO_BatchCardPlan In ldBatchCards
                ' VB reads this as (total card ID = plan card ID) = False, so the running total is
                ' pushed when the card changes after a total has begun.
                If typBatchTotal.BatchCardID = bcpThis.BatchCardID = False And typBatchTotal.BatchCardID > 0 Then
                    llMoveBatches.Add(typBatchTotal)
                    typBatchTotal = New MoveBatches
                End If
                typBatchTotal.BatchCardID = bcpThis.BatchCardID
                typBatchTotal.QTY += bcpThis.Quantity
                typBatchTotal.Hours += bcpThis.DurationHours
            Next
            ' No buffered plans: each buffered card's quantity less QtyCompleted, keeping only
            ' positive remainders.
            If ldBatchCards.Count = 0 Then
                'no batch card plan in buffer (aka preparing SPECIFIC Shift)
                For Each bcThis As cls_VALLATRO_BatchCard In _Buffer_BatchCards.Values
                    typBatchTotal = New MoveBatches
                    typBatchTotal.BatchCardID = bcThis.ID
                    typBatchTotal.QTY = bcThis.Quantity - bcThis.QtyCompleted
                    typBatchTotal.Hours = GetBatchCardDuration(typBatchTotal.QTY, typConnection)
                    If typBatchTotal.QTY > 0 Then
                        llMoveBatches.Add(typBatchTotal)
                    End If
                Next
            Else
                llMoveBatches.Add(typBatchTotal)
            End If
            ' Dates typFirstShift to the shift the start falls in; the local start is then
            ' replaced by dtResultStart.
            FindNextAvailableShift(dtBestStartDateToUse, typWorkCentres, typConnection, typFirstShift, True, bOverDueAllowed)

            'Reevaluate
            dtBestStartDateToUse = dtResultStart
            For Each typMoveThis As MoveBatches In llMoveBatches
                dtSearchDateTime = typFirstShift.StartTime
                'Initialize for counters etc.
                Dim decTotalQty As Decimal = typMoveThis.QTY
                BatchCardID = typMoveThis.BatchCardID
                BatchTotalQuantity = decTotalQty
                _typBatchCard = clsPlanningCommon.GetBatchCardFromBuffer(BatchCardID, _sdBuffer_BatchCard, typConnection, True)
                _typProcedure = clsPlanningCommon.GetProcedureFromBuffer(_typBatchCard.ProcedureID, _sdBuffer_Procedure, typConnection, True)
                ' Called only to set _decUsing_UnitsPerHour for this card.
                GetBatchCardDuration(decTotalQty, typConnection)
                Do While decTotalQty > 0
                    Dim duration As TimeSpan = typFirstShift.EndTime.Subtract(dtBestStartDateToUse)
                    Dim decLeftToWC As Decimal = decTotalQty
                    Dim decWCHoursToUse As Decimal
                    ' Usable hours run from the start to the shift end, capped at the
                    ' auto-schedule hours; when less remains, the hours beyond the auto allowance
                    ' (OverallHours less auto hours) are taken off, floored at 0. With 19.75
                    ' overall and 14 auto hours: 16 hours left give 14, 10 give 4.25, 3 give 0.
                    If duration.TotalHours > typFirstShift.AutoScheduleMinutes / 60 Then
                        decWCHoursToUse = typFirstShift.AutoScheduleMinutes / 60
                    Else
                        'UNDER AUTOMATIC CONDITIONS THE WC UPTO THE NEXT interval... until OVERTIME IS REACHED
                        'UNSUPPORTED VERSION OF DEADTIME (LYING_IDLE)
                        Dim decWCHoursAllowanceUnused As Decimal = typFirstShift.OverallHours - (typFirstShift.AutoScheduleMinutes / 60)  'IN DAY SHIFT IT WOULD BE 19.75 -14 = 5.75
                        Dim decUsedHours As Double = typFirstShift.AutoScheduleMinutes / 60 - decUsingLeftOverHours  'IN DAY SHIFT = 14-0 = 14.00
                        Dim dTimeSinceMidnight As TimeSpan = dtBestStartDateToUse.Subtract(typFirstShift.StartTime)
                        decWCHoursToUse = decUsedHours - dTimeSinceMidnight.TotalHours
                        decWCHoursToUse = duration.TotalHours - decWCHoursAllowanceUnused
                        If decWCHoursToUse < 0 Then decWCHoursToUse = 0
                    End If

                    Dim decQTYUsedInWC As Decimal = _decUsing_UnitsPerHour * decWCHoursToUse
                    ' More than the usable capacity splits the card here, zero capacity stamps an
                    ' empty block and moves on, otherwise the rest fits. Example: 4.25 hours at
                    ' 1500 Uph hold 6375, so a card of 9000 places 6375 and carries 2625.
                    If decLeftToWC > decQTYUsedInWC And decQTYUsedInWC > 0 Then
                        decLeftToWC = decQTYUsedInWC
                        decUsingLeftOverHours = decQTYUsedInWC / _decUsing_UnitsPerHour
                    Else
                        If decWCHoursToUse = 0 Then
                            decUsingLeftOverHours = 0
                            decLeftToWC = 0
                        Else
                            decUsingLeftOverHours = decLeftToWC / _decUsing_UnitsPerHour
                        End If
                    End If
                    ' The shift is recorded for tidying once per start, work centre and shift.
                    AddToShiftTidyList(dtSearchDateTime, typWorkCentres.ID, typFirstShift.ID, typConnection)


                    StampCurrentSchedule(typWorkCentres.ID, dtBestStartDateToUse, decUsingLeftOverHours, typFirstShift, dtSearchDateTime, decLeftToWC, typConnection)

                    decTotalQty = decTotalQty - decLeftToWC
                    ' A leftover that rounds to 0.00, such as 0.004, is dropped.
                    If Math.Round(decTotalQty, 2) <> decTotalQty _
                            And Math.Round(decTotalQty, 2) = 0 Then
                        clsCommonFunctions.DebugWriteline("Warning QTY TO SMALL, rounded to Zero")
                        decTotalQty = 0
                    End If
                    ' A carry-over goes to the next available shift, starting at its start with no
                    ' leftover hours; otherwise the start advances by the hours just used so the
                    ' next card follows directly.
                    If decTotalQty > 0 Then
                        FindNextAvailableShift(dtBestStartDateToUse, typWorkCentres, typConnection, typFirstShift, False, bOverDueAllowed)
                        dtSearchDateTime = dtBestStartDateToUse
                        decUsingLeftOverHours = 0
                    Else
                        dtBestStartDateToUse = dtBestStartDateToUse.AddHours(decUsingLeftOverHours)
                    End If
                Loop

            Next
            dtResultEnd = dtBestStartDateToUse


            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Adds the start, work-centre and shift triple unless an identical one is already listed.
    ''' </summary>
    Private Sub AddToShiftTidyList(dShiftStartDate As Date, lWorkCentreID As Long, lShiftID As Long, typConnection As IConnectionVars)
        Try

            Dim typCurrentTidy As New clsShiftPlanning.clsShiftToTidy
            Dim bFound As Boolean = False
            For iPoint As Integer = 0 To _glShiftsToTidy.Count - 1
                If _glShiftsToTidy(iPoint).dtShiftStart = dShiftStartDate AndAlso _glShiftsToTidy(iPoint).lWorkCentreID = lWorkCentreID AndAlso _glShiftsToTidy(iPoint).lShiftID = lShiftID Then
                    bFound = True
                End If
            Next
            If bFound = False Then
                typCurrentTidy.dtShiftStart = dShiftStartDate
                typCurrentTidy.lWorkCentreID = lWorkCentreID
                typCurrentTidy.lShiftID = lShiftID
                _glShiftsToTidy.Add(typCurrentTidy)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Tests a bit of ScheduleFlags through clsPlanningCommon.IsFlagSet; an error returns False.
    ''' </summary>
    Private Function IsFlagSet(eFlagToCheck As eBatchSchedulingFlags, typConnection As IConnectionVars) As Boolean
        Try
            Return (clsPlanningCommon.IsFlagSet(ScheduleFlags, eFlagToCheck, typConnection))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
End Class
