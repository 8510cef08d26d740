' Shows production batch plans as appointments on a DevExpress scheduler, with one resource row
' per work centre. InitialiseCalendar sets up the control and the storage field mappings, adds
' unavailable days as holidays, and caches formula-to-work-centre links, shifts and status labels.
' It then binds the work-centre table and swaps in custom header and navigation services. Batch
' schedules and dependency links load on a BackgroundWorker: StartNewThread hands a
' GanttDataLoadCriteria to AsyncReloadData, which reloads only when the request goes beyond what
' was last loaded and raises DataBeingLoaded before and FreshDataLoaded after. Setting
' MasterBatchID narrows the batch and dependency queries to the work centres that the master
' batch's formulas may use, and stock-forecast warnings come from a cache that a second background
' thread fills when a lookup misses.
Imports DBConnector.DBConnector
Imports System.ComponentModel
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA_DX_Controls.clsCommonFunctions
Imports Microsoft.Data.SqlClient

Public Class clsProdScheduleCalendar
    Implements IDisposable

    ''' <summary>
    ''' Host form passed to the constructor and kept for the life of the object.
    ''' </summary>
    Private _frmHost As Form
    ''' <summary>
    ''' Scheduler control assigned in InitialiseCalendar; InitialiseServices and SetDataToControl
    ''' use it, so they must run after that assignment.
    ''' </summary>
    Private _xtraCalendar As DevExpress.XtraScheduler.SchedulerControl
    ''' <summary>
    ''' Storage assigned in InitialiseCalendar; LoadAppointmentLabels and LoadInitialData write into
    ''' it, so they depend on that assignment having run first.
    ''' </summary>
    Private _xtraStorage As DevExpress.XtraScheduler.SchedulerStorage
    ''' <summary>
    ''' Zero or less means no master batch is selected; the MasterBatchID setter writes here and
    ''' then rebuilds or clears the master-batch work-centre lists.
    ''' </summary>
    Private _lMasterBatchID As Long = 0
    ''' <summary>
    ''' Formula ID mapped to the active formula/work-centre rows, limited to the batch cards of the
    ''' current master batch; GetAllFMWorkCentresPossible rebuilds it and PrepareForMasterBatch
    ''' clears it when no master batch is set.
    ''' </summary>
    Private _dicMBFMWCs As New Dictionary(Of Long, List(Of cls_VALLATRO_FMWorkCentre))
    ''' <summary>
    ''' Every active formula/work-centre row, grouped by formula ID and loaded once during
    ''' initialisation; CanFormulaGoInWorkCentre, GetAllMatchingWorkCentres and
    ''' GetMatchingFMWorkCentre read only this dictionary and never query the database.
    ''' </summary>
    Private _dicAllFMWCs As New Dictionary(Of Long, List(Of cls_VALLATRO_FMWorkCentre))
    ''' <summary>
    ''' Distinct work-centre IDs reachable by the current master batch; when it is non-empty,
    ''' GetWorkCentreQuery uses it instead of the criteria's own work-centre list.
    ''' </summary>
    Private _glAllMBWorkCentres As New List(Of Long)
    ''' <summary>
    ''' Carries the database connector and the error handler; every method logs its failures through
    ''' chlHandler instead of throwing.
    ''' </summary>
    Private _typConnection As IConnectionVars
    ''' <summary>
    ''' Stamped on the worker thread each time AsyncReloadData reports that it really reloaded.
    ''' </summary>
    Private _LastDataLoadTime As Date
    ''' <summary>
    ''' Shifts keyed by ID; because the dictionary is sorted, GetMatchingShift tests shifts in
    ''' ascending ID order and returns the first one that matches.
    ''' </summary>
    Public _glAllShifts As New SortedDictionary(Of Long, cls_Shift)


    ''' <summary>
    ''' Returns the live list instance that GetAllFMWorkCentresPossible clears and refills, so
    ''' callers see later changes, and any edit they make alters the work-centre filter used by the
    ''' SQL builders.
    ''' </summary>
    Public ReadOnly Property AllPotentialWCID() As List(Of Long)
        Get
            Return _glAllMBWorkCentres
        End Get
    End Property
    ''' <summary>
    ''' Every assignment, even of the same value, runs PrepareForMasterBatch, which may query the
    ''' database on the calling thread.
    ''' </summary>
    Public Property MasterBatchID() As Long
        Get
            Return _lMasterBatchID
        End Get
        Set(value As Long)
            _lMasterBatchID = value
            PrepareForMasterBatch()
        End Set
    End Property
    ''' <summary>
    ''' Written from the BackgroundWorker thread, so a UI-thread reader may see the previous value
    ''' while a load is running.
    ''' </summary>
    Public ReadOnly Property LastDataLoadTime() As Date
        Get
            Return _LastDataLoadTime
        End Get
    End Property

    ''' <summary>
    ''' Only stores its arguments; no database or control work happens until InitialiseCalendar is
    ''' called.
    ''' </summary>
    Public Sub New(ByRef frmHost As Form, typConnection As IConnectionVars)
        MyBase.New()
        _frmHost = frmHost
        _typConnection = typConnection
    End Sub

#Region "Setup Calendar"

    ''' <summary>
    ''' Sets up the control and storage, then runs the loaders in order. It returns True unless an
    ''' exception escapes straight into this method. Each loader catches and logs its own errors, so
    ''' a failed holiday, shift or label load still leaves the result True.
    ''' </summary>
    Public Function InitialiseCalendar(ByRef xtraCalendar As DevExpress.XtraScheduler.SchedulerControl,
                                       ByRef xtraStorage As DevExpress.XtraScheduler.SchedulerStorage,
                                       ByRef typThreadCriteria As GanttDataLoadCriteria) As Boolean

        ' Nothing assigned to a Boolean is False, so any exception caught below leaves the result
        ' False.
        Dim bReturn As Boolean = Nothing

        Try
            _xtraCalendar = xtraCalendar
            _xtraStorage = xtraStorage

            ' Paired with the EndUpdate in Finally so the control is always released from update
            ' mode, even when a step throws.
            xtraCalendar.BeginUpdate()
            ' The client and the storage both use the machine's local zone, so the times read from
            ' the database show unshifted.
            xtraCalendar.OptionsBehavior.ClientTimeZoneId = TimeZoneInfo.Local.Id
            xtraStorage.TimeZoneId = TimeZoneInfo.Local.Id
            xtraCalendar.OptionsCustomization.AllowAppointmentResize = DevExpress.XtraScheduler.UsedAppointmentType.None
            ' Appointment IDs come from the plan-row ID column of the data source, so the storage
            ' is told not to write generated IDs back into it.
            xtraStorage.Appointments.CommitIdToDataSource = False
            ' Navigation is limited to five years before and ten years after the moment of
            ' initialisation; later navigation cannot pass these fixed bounds.
            xtraCalendar.LimitInterval.Start = Now.AddYears(-5)
            xtraCalendar.LimitInterval.End = Now.AddYears(10)

            ' These resource mappings match the columns returned by GetSQL_SelectedWorkCentres;
            ' ParentID is always NULL there, so the resources form a flat list.
            xtraStorage.Resources.Mappings.Caption = "Code"
            xtraStorage.Resources.Mappings.ParentId = "ParentID"
            xtraStorage.Resources.Mappings.Id = "ID"

            ' Each mapped name is a column alias produced by GetSQL_BatchCardSchedules, for
            ' example StartTime and EndTime, which come from BatchDateTime plus DurationHours;
            ' renaming a column there breaks the binding here.
            xtraStorage.Appointments.Mappings.Start = "StartTime"
            xtraStorage.Appointments.Mappings.End = "EndTime"
            xtraStorage.Appointments.Mappings.Description = "Notes"
            xtraStorage.Appointments.Mappings.Label = "Label"
            xtraStorage.Appointments.Mappings.Subject = "ProductDesc"
            xtraStorage.Appointments.Mappings.Status = "Status"
            xtraStorage.Appointments.Mappings.Type = "Type"
            xtraStorage.Appointments.Mappings.PercentComplete = "PercComplete"
            xtraStorage.Appointments.Mappings.AllDay = "AllDay"
            xtraStorage.Appointments.Mappings.Location = "Location"
            xtraStorage.Appointments.Mappings.ResourceId = "WorkCentreID"
            xtraStorage.Appointments.Mappings.AppointmentId = "ID"

            ' Cleared first so that a second call does not add duplicate mappings; note that the
            ' BatchCardNumber custom field reads the BatchNumber column, while the other names
            ' match their columns exactly.
            xtraStorage.Appointments.CustomFieldMappings.Clear()
            xtraStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("FormulaID", "FormulaID"))
            xtraStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("BatchCardID", "BatchCardID"))
            xtraStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("Quantity", "Quantity"))
            xtraStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("EstDueDate", "EstDueDate"))
            xtraStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("DurationHours", "DurationHours"))
            xtraStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("BatchCardStatusID", "BatchCardStatusID"))
            xtraStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("BatchCardNumber", "BatchNumber"))
            xtraStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("ProductID", "ProductID"))
            xtraStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("ProductCode", "ProductCode"))
            xtraStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("ProductDesc", "ProductDesc"))
            xtraStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("ShiftID", "ShiftID"))
            xtraStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("TopMasterBatchID", "TopMasterBatchID"))
            ' IsBatchPartsWarning reads this custom field, and IsBatchOverDue reads EstDueDate,
            ' both through Appointment.CustomFields.
            xtraStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("StockForecastWarning", "StockForecastWarning"))
            xtraStorage.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("StatusID", "StatusID"))

            ' Matches the ParentID, DependentID and Type columns produced by both dependency
            ' queries, which set Type to 0 or 1.
            xtraStorage.AppointmentDependencies.Mappings.ParentId = "ParentID"
            xtraStorage.AppointmentDependencies.Mappings.DependentId = "DependentID"
            xtraStorage.AppointmentDependencies.Mappings.Type = "Type"

            xtraCalendar.ActiveView.AppointmentDisplayOptions.ShowRecurrence = False
            xtraCalendar.ActiveView.AppointmentDisplayOptions.ShowReminder = False
            ' With Custom, the control raises its per-appointment edit-permission event instead of
            ' allowing or blocking all edits.
            xtraCalendar.OptionsCustomization.AllowAppointmentEdit = DevExpress.XtraScheduler.UsedAppointmentType.Custom
            xtraCalendar.OptionsCustomization.AllowInplaceEditor = DevExpress.XtraScheduler.UsedAppointmentType.None
            ' Appointments whose WorkCentreID has no visible resource, for example after
            ' FilterResources, are hidden rather than shown unassigned.
            xtraCalendar.OptionsView.ShowOnlyResourceAppointments = True
            xtraCalendar.DayView.ShowAllDayArea = True
            xtraCalendar.DayView.TimeRulers(0).TimeMarkerVisibility = DevExpress.XtraScheduler.TimeMarkerVisibility.Never
            xtraCalendar.Views.GanttView.ResourcesPerPage = 12
            ' Every weekday becomes a work day. This must come before MergeUnavailableDates,
            ' because the holidays live in the same WorkDays collection and Clear would remove
            ' them.
            xtraCalendar.WorkDays.BeginUpdate()
            xtraCalendar.WorkDays.Clear()
            xtraCalendar.WorkDays.Add(DevExpress.XtraScheduler.WeekDays.AllWeek)
            xtraCalendar.WorkDays.EndUpdate()
            MergeUnavailableDates(xtraCalendar)
            ' Step order matters: the formula/work-centre cache, shifts and labels are ready
            ' before the resources are bound, and the services are swapped last so that their
            ' first layout pass sees the bound resources.
            LoadAllFMWorkCentres()
            LoadAllShifts()
            LoadAppointmentLabels()
            LoadInitialData(typThreadCriteria)
            InitialiseServices()

            bReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        Finally
            xtraCalendar.EndUpdate()
        End Try
        Return bReturn

    End Function
    ''' <summary>
    ''' Replaces the scheduler's header caption, header tooltip and date navigation services with
    ''' custom ones. The caption and tooltip wrappers are built around the original service
    ''' instances, so those instances are fetched before RemoveService drops them from the control.
    ''' </summary>
    Private Function InitialiseServices()
        Try
            Dim HCSServiceFromScheduler As DevExpress.XtraScheduler.Services.IHeaderCaptionService = TryCast(_xtraCalendar.GetService(GetType(DevExpress.XtraScheduler.Services.IHeaderCaptionService)), DevExpress.XtraScheduler.Services.IHeaderCaptionService)
            Dim CustomCaptionService As New clsProdSchedule_Services.CustomHeaderCaptionService(HCSServiceFromScheduler, _typConnection)
            Dim HCTServiceFromScheduler As DevExpress.XtraScheduler.Services.IHeaderToolTipService = TryCast(_xtraCalendar.GetService(GetType(DevExpress.XtraScheduler.Services.IHeaderToolTipService)), DevExpress.XtraScheduler.Services.IHeaderToolTipService)
            Dim CustomToolTipService As New clsProdSchedule_Services.CustomHeaderToolTipService(HCTServiceFromScheduler)
            Dim DTNSNavigationServiceFromScheduler As New clsProdSchedule_Services.CustomDateTimeNavigationService(_xtraCalendar, _typConnection)
            ' The caption service gets a direct reference to the scheduler in addition to the
            ' original service it wraps.
            CustomCaptionService._XtraScheduler = _xtraCalendar
            _xtraCalendar.RemoveService(GetType(DevExpress.XtraScheduler.Services.IHeaderCaptionService))
            _xtraCalendar.AddService(GetType(DevExpress.XtraScheduler.Services.IHeaderCaptionService), CustomCaptionService)
            _xtraCalendar.RemoveService(GetType(DevExpress.XtraScheduler.Services.IHeaderToolTipService))
            _xtraCalendar.AddService(GetType(DevExpress.XtraScheduler.Services.IHeaderToolTipService), CustomToolTipService)
            _xtraCalendar.RemoveService(GetType(DevExpress.XtraScheduler.Services.IDateTimeNavigationService))
            _xtraCalendar.AddService(GetType(DevExpress.XtraScheduler.Services.IDateTimeNavigationService), DTNSNavigationServiceFromScheduler)
            ' Forces the active view to lay out again so the new captions and tooltips are used at
            ' once.
            _xtraCalendar.ActiveView.LayoutChanged()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Function
    ''' <summary>
    ''' Binds the work-centre resource table. A dataset already on the criteria is reused; otherwise
    ''' the table is queried and stored back on the criteria, so LoadAllData later skips the same
    ''' query.
    ''' </summary>
    Private Sub LoadInitialData(ByRef typLoadDetails As GanttDataLoadCriteria)
        Try
            Dim bsdWCResource As New BindingSource
            ' OrElse matters here: Tables is read only when the dataset exists, and a dataset with
            ' no tables, as from a failed query, counts as missing.
            If typLoadDetails.dtsWCResource Is Nothing OrElse
                    typLoadDetails.dtsWCResource.Tables.Count = 0 Then
                typLoadDetails.dtsWCResource = GetResourceDataset()

            End If

            _xtraStorage.BeginUpdate()
            ' Only the first table is bound, through a BindingSource placed on its first row; the
            ' storage's Resources then read ID, Code and ParentID from it.
            bsdWCResource.DataSource = typLoadDetails.dtsWCResource.Tables(0)
            bsdWCResource.Position = 0
            _xtraStorage.Resources.DataSource = bsdWCResource
            _xtraStorage.EndUpdate()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Overdue means the date part of EstDueDate falls before the date part of the appointment's
    ''' displayed start. For example, a due date of day 5 at 23:00 with a start on day 6 at 01:00 is
    ''' overdue, while a start on day 5 at 22:00 is not. A DBNull due date gives False.
    ''' </summary>
    Public Function IsBatchOverDue(ByRef aptViewInfo As DevExpress.XtraScheduler.Drawing.AppointmentViewInfo) As Boolean

        Dim bOverdue As Boolean = False
        Dim dtDueDate As Date?

        Try
            If Not IsDBNull(aptViewInfo.Appointment.CustomFields("EstDueDate")) Then
                dtDueDate = aptViewInfo.Appointment.CustomFields("EstDueDate")
            End If

            ' With no due date, Exit Try leaves bOverdue at False.
            If dtDueDate Is Nothing Then Exit Try

            If dtDueDate.Value.Date < aptViewInfo.Interval.Start.Date Then
                bOverdue = True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try
        Return bOverdue

    End Function
    ''' <summary>
    ''' True only when the StockForecastWarning custom field equals YesNoType.Yes; a missing field
    ''' or a failed comparison is logged and gives False.
    ''' </summary>
    Public Function IsBatchPartsWarning(ByRef aptViewInfo As DevExpress.XtraScheduler.Drawing.AppointmentViewInfo) As Boolean

        Dim bWarning As Boolean = False

        Try
            bWarning = (aptViewInfo.Appointment.CustomFields("StockForecastWarning") = YesNoType.Yes)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try
        Return bWarning

    End Function

    ''' <summary>
    ''' Reads the active unavailable days of the VALLATRO type and adds each one to the control's
    ''' WorkDays as a holiday, using the reason text as its name.
    ''' </summary>
    Private Function MergeUnavailableDates(ByRef xtraCalendar As DevExpress.XtraScheduler.SchedulerControl)
        Try

            ' The enum is cast to Integer so that its numeric value is written into the WHERE text
            ' passed to GetSQL_UnavailableDates.
            Dim sSelectUnavail As String = String.Concat(" WHERE [Active] = 1 AND TypeId = ", CInt(e_UnavailableDateType.VALLATRO))
            Dim sSQL_UnavailableDates As String = clsUnavailableDates.GetSQL_UnavailableDates(_typConnection, sSelectUnavail)
            Dim dts As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL_UnavailableDates)
            ' DatasetIsEmpty results: False means there are rows, so the empty Case falls through
            ' to the loop; True means nothing to add; Neither and Error log the connector's last
            ' exception and stop.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.Neither
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException)
                    Exit Try
                Case TrueFalseErrorType.False
                Case TrueFalseErrorType.True
                    Exit Try
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException)
                    Exit Try
            End Select

            Dim DxCollBase As DevExpress.XtraScheduler.WorkDaysCollection
            DxCollBase = xtraCalendar.WorkDays
            ' Batches the holiday additions so the collection reports one change instead of one
            ' per row.
            DxCollBase.BeginUpdate()
            For i As Integer = 0 To dts.Tables(0).Rows.Count - 1
                ' A NULL date or reason makes CDate or CStr throw; the exception is logged and the
                ' remaining rows are not added, while holidays already added stay.
                DxCollBase.AddHoliday(CDate(dts.Tables(0).Rows(i)("DateDayUnavail")), CStr(dts.Tables(0).Rows(i)("ReasonDesc")))
            Next i
            DxCollBase.EndUpdate()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Function

    ''' <summary>
    ''' Runs one query on its own connection from the connector and disposes the adapter and command
    ''' and closes the connection in Finally. A failed query gives a DataSet with no tables. When no
    ''' connection is available, Exit Function returns Nothing, because the implicit return value
    ''' was never set.
    ''' </summary>
    Private Function UseNewDBConnection(sSQL As String) As DataSet

        Dim dts As New DataSet
        Dim dbConn As SqlConnection = Nothing
        Dim comDataLookup As SqlCommand = Nothing
        Dim daNewRecordsCount As SqlDataAdapter = Nothing

        Try
            dbConn = _typConnection.dbcConnector.GetNewConnection
            If dbConn Is Nothing Then Exit Function

            dbConn.Open()
            comDataLookup = New SqlCommand(sSQL, dbConn)
            ' Allows the query up to 300 seconds, in place of the default command timeout.
            comDataLookup.CommandTimeout = 300

            daNewRecordsCount = New SqlDataAdapter(comDataLookup)
            daNewRecordsCount.Fill(dts)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        Finally
            If daNewRecordsCount IsNot Nothing Then daNewRecordsCount.Dispose()
            If comDataLookup IsNot Nothing Then comDataLookup.Dispose()
            If dbConn IsNot Nothing Then
                dbConn.Close()
                dbConn.Dispose()
            End If
        End Try
        Return dts

    End Function
    ''' <summary>
    ''' Builds the schedule SQL from the criteria and returns whatever UseNewDBConnection produced,
    ''' including an empty or table-less DataSet; the Select only decides what gets logged.
    ''' </summary>
    Private Function GetBatchesDataset(ByRef typLoadDetails As GanttDataLoadCriteria) As DataSet

        GetBatchesDataset = Nothing

        Try
            Dim sSQL As String = ""
            Dim arrRecordsFieldArray(1) As DataColumn

            sSQL = GetSQL_BatchCardSchedules(typLoadDetails)

            GetBatchesDataset = UseNewDBConnection(sSQL)
            ' True, meaning no rows, still returns the empty DataSet to the caller; only Neither
            ' and Error are logged.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(GetBatchesDataset)
                Case TrueFalseErrorType.Neither
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException)
                    Exit Try
                Case TrueFalseErrorType.False
                Case TrueFalseErrorType.True
                    Exit Try
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException)
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Function

    ''' <summary>
    ''' Public so that callers can prepare the work-centre dataset in advance; LoadInitialData and
    ''' LoadAllData call it only when the criteria carries no usable dataset.
    ''' </summary>
    Public Function GetResourceDataset() As DataSet

        GetResourceDataset = Nothing

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_SelectedWorkCentres()

            GetResourceDataset = UseNewDBConnection(sSQL)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(GetResourceDataset)
                Case TrueFalseErrorType.Neither
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException)
                    Exit Try
                Case TrueFalseErrorType.False
                Case TrueFalseErrorType.True
                    Exit Try
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException)
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Function

    ''' <summary>
    ''' Dependencies are built by GetSQL_BatchProductDependencies, one Type 1 link per product
    ''' group, using the same return and logging pattern as GetBatchesDataset.
    ''' </summary>
    Private Function GetDependenciesDataset(ByRef typLoadDetails As GanttDataLoadCriteria) As DataSet

        GetDependenciesDataset = Nothing

        Try
            Dim sSQL As String = ""
            Dim arrRecordsFieldArray(1) As DataColumn

            sSQL = GetSQL_BatchProductDependencies(typLoadDetails)

            GetDependenciesDataset = UseNewDBConnection(sSQL)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(GetDependenciesDataset)
                Case TrueFalseErrorType.Neither
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException)
                    Exit Try
                Case TrueFalseErrorType.False
                Case TrueFalseErrorType.True
                    Exit Try
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException)

            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds one Type 0 link for each pairing of a plan row with a plan row of its batch card's
    ''' parent card. A card with a parent whose card has two plan rows gives two links. The child
    ''' plan row is the ParentID and the parent card's plan row is the DependentID.
    ''' </summary>
    Private Function GetSQL_AllBatchDependencies(ByRef typLoadDetails As GanttDataLoadCriteria) As String

        GetSQL_AllBatchDependencies = String.Empty

        Try
            Dim sWorkCentreFilter As String = GetWorkCentreQuery(typLoadDetails)

            GetSQL_AllBatchDependencies = " SELECT * FROM (" & vbNewLine
            GetSQL_AllBatchDependencies &= "   SELECT " & vbNewLine
            ' ROW_NUMBER supplies a unique link ID for the dependency storage, because the source
            ' rows have no key of their own.
            GetSQL_AllBatchDependencies &= "     ROW_NUMBER() OVER (ORDER BY BCP.ID) AS ID " & vbNewLine
            GetSQL_AllBatchDependencies &= "     ,PARENT.ID AS DependentID  " & vbNewLine
            GetSQL_AllBatchDependencies &= "     ,BCP.ID AS ParentID " & vbNewLine
            GetSQL_AllBatchDependencies &= "     ,0 AS [Type] " & vbNewLine
            GetSQL_AllBatchDependencies &= "   FROM [VALLATRO_BatchCardPlan] BCP " & vbNewLine
            GetSQL_AllBatchDependencies &= "   LEFT JOIN [VALLATRO_BatchCard] BC ON BC.ID = BCP.BatchCardID  " & vbNewLine
            GetSQL_AllBatchDependencies &= "   LEFT JOIN [VALLATRO_BatchCardPlan] PARENT ON PARENT.BatchCardID = BC.ParentBatchCardID  " & vbNewLine
            GetSQL_AllBatchDependencies &= "   WHERE " & vbNewLine
            ' Turns the LEFT JOINs into a filter: plan rows whose card has no parent card, or
            ' whose parent card has no plan rows, are dropped.
            GetSQL_AllBatchDependencies &= "     PARENT.ID IS NOT NULL " & vbNewLine
            GetSQL_AllBatchDependencies &= "     AND " & vbNewLine
            ' The date window and the work-centre filter apply only to the child plan row, so a
            ' link is kept even when the parent plan lies outside the loaded range.
            GetSQL_AllBatchDependencies &= "     BCP.BatchDateTime BETWEEN " & _typConnection.dbcConnector.Date2SQL(typLoadDetails.LoadedFrom)
            GetSQL_AllBatchDependencies &= " AND " & _typConnection.dbcConnector.Date2SQL(typLoadDetails.LoadedTo) & vbNewLine

            If sWorkCentreFilter <> "" Then
                GetSQL_AllBatchDependencies &= " AND BCP.WorkCentreID IN (" & sWorkCentreFilter & ") "
            End If

            GetSQL_AllBatchDependencies &= " ) AS BatchDependencies " & vbNewLine
            GetSQL_AllBatchDependencies &= "   ORDER BY " & vbNewLine
            GetSQL_AllBatchDependencies &= "      ParentID, DependentID " & vbNewLine

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the ranked rows behind the product-level links. Each child plan row whose card has a
    ''' parent card is paired with every plan row of that parent card. The rows are grouped by child
    ''' product, parent product and the top master batch of each side. In each group, only the
    ''' earliest child plan and the earliest parent plan by BatchDateTime keep their IDs, in
    ''' ThisChildID and ThisParentID.
    ''' </summary>
    Private Function GetSQL_BatchInShiftDependencies_MainInnerQuery(ByRef typLoadDetails As GanttDataLoadCriteria) As String
        GetSQL_BatchInShiftDependencies_MainInnerQuery = String.Empty

        Try
            Dim sStatusFilter As String = GetStatusQuery(typLoadDetails, "BC.")
            Dim sStatusFilterParent As String = GetStatusQuery(typLoadDetails, "BCPARENT.")
            Dim sWorkCentreFilter As String = GetWorkCentreQuery(typLoadDetails)

            GetSQL_BatchInShiftDependencies_MainInnerQuery &= " SELECT " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= " * " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= " FROM " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= " ( " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= " SELECT" & vbNewLine
            ' SQL Server accepts ORDER BY inside a derived table only together with TOP, so TOP
            ' 100 PERCENT is there to allow the ordering below.
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & "TOP 100 PERCENT" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & "TableOfRankedShiftBatches.*" & vbNewLine
            ' Only the row numbered 1 in its partition keeps an ID; rows carrying neither kept ID
            ' are removed by the outer WHERE at the end.
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & ",CASE WHEN ChildBestRowNumber = 1 THEN ChildID ELSE NULL END AS ThisChildID" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & ",CASE WHEN ParentBestRowNumber = 1 THEN ParentID ELSE NULL END AS ThisParentID" & vbNewLine
            ' DENSE_RANK over the same four keys used as the ROW_NUMBER partitions gives every row
            ' of a partition the same group number. Groups are numbered 1, 2, 3 and so on, with no
            ' gaps, and the self-join in GetSQL_BatchProductDependencies matches rows on this
            ' number.
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & ",DENSE_RANK() OVER(  -- Final Grouping" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & "ORDER BY " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & "--ShiftDate" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & "--,ShiftID" & vbNewLine & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & "ProductID " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & ",ParentProdID" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & ",ChildTopMB" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & ",ParentTopMB" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & ") AS GroupingRowNumber" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= " FROM" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= " (" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & "SELECT" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & "BCP.ID  AS ChildID" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & ",PARENT.ID AS ParentID" & vbNewLine
            ' DATEADD(dd, 0, DATEDIFF(dd, 0, x)) drops the time of day, so ShiftDate is midnight
            ' of the shift's start day; it is used only for output and ordering.
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & ",DATEADD(dd, 0, DATEDIFF(dd, 0,BCP.ShiftStartDate)) AS ShiftDate" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & ",BCP.ShiftID " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & ",BC.ProductID " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & ",BCPARENT.ProductID AS ParentProdID " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & ",TOPMB.TopMasterBatchID AS ChildTopMB" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & ",PARENTTOPMB.TopMasterBatchID AS ParentTopMB" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & ",BCP.BatchDateTime " & vbNewLine
            ' Rows are numbered in ascending BatchDateTime order, so row 1 is the earliest child
            ' plan of its product, parent product and top-master-batch partition; ties in time are
            ' ranked in no fixed order.
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & ",ROW_NUMBER() OVER(  -- Get the LAST Child Product in Shift to be Row 1" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & "PARTITION BY " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "--DATEADD(dd, 0, DATEDIFF(dd, 0,BCP.ShiftStartDate))" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "--,BCP.ShiftID" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "BC.ProductID" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ",BCPARENT.ProductID " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ",TOPMB.TopMasterBatchID" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ",PARENTTOPMB.TopMasterBatchID" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & "ORDER BY BCP.BatchDateTime) AS ChildBestRowNumber" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & ",PARENT.ShiftStartDate AS PSDate " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & ",PARENT.ShiftID AS PShiftID" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & ",PARENT.BatchDateTime AS PBAtchDateTime" & vbNewLine
            ' Same partition, ordered by the parent plan's BatchDateTime ascending, so row 1
            ' carries the earliest parent plan. For example, with one child plan c1 and parent
            ' plans p1 at 06:00 and p2 at 07:00, the p1 row gets ThisParentID = p1.
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & ",ROW_NUMBER() OVER(  -- Get the FIRST Parent Product in Shift to be Row 1" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & "PARTITION BY " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "--DATEADD(dd, 0, DATEDIFF(dd, 0,BCP.ShiftStartDate))" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "--,BCP.ShiftID" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "BC.ProductID" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ",BCPARENT.ProductID " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ",TOPMB.TopMasterBatchID" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ",PARENTTOPMB.TopMasterBatchID" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "--,DATEADD(dd, 0, DATEDIFF(dd, 0,PARENT.ShiftStartDate))" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "--,PARENT.ShiftID" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & vbTab & vbTab & "ORDER BY PARENT.BatchDateTime) AS ParentBestRowNumber" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & "FROM [VALLATRO_BatchCardPlan] BCP " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & "LEFT JOIN [VALLATRO_BatchCard] BC ON BC.ID = BCP.BatchCardID " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & "LEFT JOIN [VALLATRO_BatchCardPlan] PARENT ON PARENT.BatchCardID = BC.ParentBatchCardID " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & "LEFT JOIN [VALLATRO_BatchCard] BCPARENT ON BCPARENT.ID = PARENT.BatchCardID " & vbNewLine
            ' dbo.GetTopMostMasterBatch is evaluated for every batch card in both derived tables,
            ' giving each side of the pairing its top master batch.
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & "LEFT JOIN (SELECT ID, dbo.GetTopMostMasterBatch(ID) AS TopMasterBatchID FROM VALLATRO_BatchCard) " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & "AS TOPMB ON TOPMB.ID = BC.ID" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & "LEFT JOIN (SELECT ID, dbo.GetTopMostMasterBatch(ID) AS TopMasterBatchID FROM VALLATRO_BatchCard) " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & "AS PARENTTOPMB ON PARENTTOPMB.ID = PARENT.BatchCardID" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & "WHERE " & vbNewLine
            ' Keeps only pairings with a real parent card, where both sides resolve to a positive
            ' top master batch; ISNULL turns unmatched LEFT JOIN rows into 0 so that they fail the
            ' test.
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & "ISNULL(BCPARENT.ID,0) > 0 " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & "AND ISNULL(TOPMB.TopMasterBatchID,0) > 0 " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & "AND ISNULL(PARENTTOPMB.TopMasterBatchID,0) > 0 " & vbNewLine

            ' Both status fragments start with AND, or are empty, so the same status list applies
            ' to the child card and to the parent card.
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= sStatusFilter & vbNewLine

            GetSQL_BatchInShiftDependencies_MainInnerQuery &= sStatusFilterParent & vbNewLine

            ' A pairing qualifies when either side's plan row is in one of the selected work
            ' centres.
            If sWorkCentreFilter <> "" Then
                GetSQL_BatchInShiftDependencies_MainInnerQuery &= " AND (BCP.WorkCentreID IN (" & sWorkCentreFilter & ") OR PARENT.WorkCentreID IN (" & sWorkCentreFilter & ")) " & vbNewLine
            End If

            ' The parenthesised OR keeps a pairing when either the child plan or the parent plan
            ' starts inside the loaded window; BETWEEN includes both ends.
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= "     AND (BCP.BatchDateTime BETWEEN " & _typConnection.dbcConnector.Date2SQL(typLoadDetails.LoadedFrom) & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= " AND " & _typConnection.dbcConnector.Date2SQL(typLoadDetails.LoadedTo) & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= "     OR Parent.BatchDateTime BETWEEN " & _typConnection.dbcConnector.Date2SQL(typLoadDetails.LoadedFrom) & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= " AND " & _typConnection.dbcConnector.Date2SQL(typLoadDetails.LoadedTo) & ")" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= " ) AS TableOfRankedShiftBatches" & vbTab & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= " ORDER BY ShiftDate, ShiftID, ProductID , ParentProdID , ChildTopMB , ParentTopMB" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & vbTab & " ,GroupingRowNumber " & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= " ) AS Ranked" & vbNewLine
            GetSQL_BatchInShiftDependencies_MainInnerQuery &= vbTab & "WHERE ThisChildID IS NOT NULL OR ThisParentID IS NOT NULL " & vbNewLine


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Function

    ''' <summary>
    ''' Joins two copies of the ranked inner query on GroupingRowNumber. The left copy gives the
    ''' chosen child plan and the right copy gives the chosen parent plan. Each group has one row
    ''' with ThisChildID and one with ThisParentID, so each group yields one Type 1 link.
    ''' </summary>
    Private Function GetSQL_BatchProductDependencies(ByRef typLoadDetails As GanttDataLoadCriteria) As String
        GetSQL_BatchProductDependencies = String.Empty

        Try

            ' The same SQL text is built twice because each derived table needs its own copy of
            ' the full subquery.
            Dim MainInner As String = GetSQL_BatchInShiftDependencies_MainInnerQuery(typLoadDetails)
            Dim InnerInner As String = GetSQL_BatchInShiftDependencies_MainInnerQuery(typLoadDetails)

            GetSQL_BatchProductDependencies &= " SELECT" & vbNewLine
            ' PARTITION BY 0 puts every row in one partition, so the link IDs run from 1 across
            ' the whole result in group order.
            GetSQL_BatchProductDependencies &= " ROW_NUMBER() OVER (PARTITION BY 0 ORDER BY LeftTable.GroupingRowNumber ) AS ID  " & vbNewLine
            GetSQL_BatchProductDependencies &= " ,LeftTable.GroupingRowNumber " & vbNewLine
            ' The child plan is written as the dependency's ParentID and the parent card's plan as
            ' its DependentID, the same orientation as GetSQL_AllBatchDependencies.
            GetSQL_BatchProductDependencies &= " ,LeftTable.ThisChildID AS ParentID " & vbNewLine
            GetSQL_BatchProductDependencies &= " ,RighterTable.ThisParentID AS DependentID " & vbNewLine
            GetSQL_BatchProductDependencies &= " ,1 AS Type " & vbNewLine
            GetSQL_BatchProductDependencies &= " FROM" & vbNewLine
            GetSQL_BatchProductDependencies &= " (" & vbNewLine
            GetSQL_BatchProductDependencies &= InnerInner
            GetSQL_BatchProductDependencies &= " ) AS LeftTable" & vbNewLine
            GetSQL_BatchProductDependencies &= " LEFT JOIN" & vbNewLine
            GetSQL_BatchProductDependencies &= " (" & vbNewLine
            GetSQL_BatchProductDependencies &= " SELECT" & vbNewLine
            GetSQL_BatchProductDependencies &= " ThisParentID" & vbNewLine
            GetSQL_BatchProductDependencies &= " ,GroupingRowNumber " & vbNewLine
            GetSQL_BatchProductDependencies &= " FROM" & vbNewLine
            GetSQL_BatchProductDependencies &= " (" & vbNewLine
            GetSQL_BatchProductDependencies &= MainInner

            GetSQL_BatchProductDependencies &= " ) " & vbNewLine
            GetSQL_BatchProductDependencies &= " AS RightTable ) " & vbNewLine
            GetSQL_BatchProductDependencies &= " AS RighterTable " & vbNewLine
            GetSQL_BatchProductDependencies &= " " & vbTab & "ON LeftTable .GroupingRowNumber = RighterTable.GroupingRowNumber " & vbNewLine
            ' Left rows that are not the chosen child, and right rows that are not the chosen
            ' parent, are dropped, which leaves exactly one pair per group.
            GetSQL_BatchProductDependencies &= " " & vbTab & "WHERE LeftTable.ThisChildID IS NOT NULL AND RighterTable.ThisParentID IS NOT NULL " & vbNewLine
            GetSQL_BatchProductDependencies &= " " & vbTab & "ORDER BY LeftTable.ThisChildID, RighterTable.ThisParentID " & vbNewLine

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds one T-SQL batch returning a row per plan in the loaded window, with the appointment
    ''' columns mapped in InitialiseCalendar. When LoadCompletionInfo is set, it also joins
    ''' per-shift completion totals to give a percent complete, capped at 100.
    ''' </summary>
    Private Function GetSQL_BatchCardSchedules(ByRef typLoadDetails As GanttDataLoadCriteria) As String

        GetSQL_BatchCardSchedules = String.Empty
        Try
            Dim sStatusFilter As String = GetStatusQuery(typLoadDetails, "BC.")
            Dim sWorkCentreFilter As String = GetWorkCentreQuery(typLoadDetails)

            GetSQL_BatchCardSchedules = " DECLARE @EndDate DATETIME " & vbNewLine
            GetSQL_BatchCardSchedules &= " DECLARE @StartDate DATETIME " & vbNewLine
            GetSQL_BatchCardSchedules &= " DECLARE @StartCompletionDate AS DateTime " & vbNewLine
            GetSQL_BatchCardSchedules &= " DECLARE @EndCompletionDate AS DateTime " & vbNewLine
            GetSQL_BatchCardSchedules &= " SET @StartDate = " & _typConnection.dbcConnector.Date2SQL(typLoadDetails.LoadedFrom) & _
                vbCrLf
            GetSQL_BatchCardSchedules &= " SET @EndDate = " & _typConnection.dbcConnector.Date2SQL(typLoadDetails.LoadedTo) & _
                vbCrLf
            ' Completions are first narrowed to one day either side of the window by
            ' CompletionDate, and then filtered exactly on ShiftReportingDate, which allows shifts
            ' that cross midnight.
            GetSQL_BatchCardSchedules &= " SET @StartCompletionDate = DATEADD(DD,-1,@StartDate) " & vbNewLine
            GetSQL_BatchCardSchedules &= " SET @EndCompletionDate = DATEADD(DD,1,@EndDate) " & vbNewLine
            GetSQL_BatchCardSchedules &= " SELECT " & vbNewLine
            GetSQL_BatchCardSchedules &= " * " & vbNewLine
            ' Caps the percentage at 100 and turns NULL into 0, so over-completion shows as full;
            ' a computed 130 becomes 100.
            GetSQL_BatchCardSchedules &= " ,CASE WHEN ISNULL(Perc,0) > 100 THEN 100 ELSE ISNULL(Perc,0) END AS PercComplete " & vbNewLine
            GetSQL_BatchCardSchedules &= " FROM (" & vbNewLine
            GetSQL_BatchCardSchedules &= " SELECT " & vbNewLine
            GetSQL_BatchCardSchedules &= " BCP.ID " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,BC.ID AS BatchCardID " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,BC.FormulaID " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,BCP.ShiftID " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,BCP.Quantity " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,BCP.DurationHours " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,PUOM.ID AS UOMParamID " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,PUOM.Code AS UOMCode " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,BC.StatusID AS BatchCardStatusID " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,BC.EstDueDate " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,BC.Notes " & vbNewLine
            ' A MasterBatchID of 0 on the card means the value is taken from the top-most batch
            ' card instead.
            GetSQL_BatchCardSchedules &= " ,CASE WHEN BC.MasterBatchID = 0 THEN TOPBC.MasterBatchID ELSE BC.MasterBatchID END AS TopMasterBatchID " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,ISNULL(PSTATUS.RowBackColour,'') AS BatchCardColour " & vbNewLine
            ' The cast to SMALLDATETIME rounds the start time to the minute.
            GetSQL_BatchCardSchedules &= " ,CAST(BCP.BatchDateTime AS SMALLDATETIME) AS StartTime " & vbNewLine
            ' The duration in hours is turned into whole minutes by truncation. For example, 1.75
            ' h gives 105 minutes, while 0.01 h gives 0.6, which becomes 0 minutes, so the
            ' appointment ends where it starts.
            GetSQL_BatchCardSchedules &= " ,CAST(DATEADD(mi,CAST(BCP.DurationHours * 60.0 AS INT),BCP.BatchDateTime) AS SMALLDATETIME) AS EndTime " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,BC.BatchNumber " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,BC.StatusID " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,BC.ProductID " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,P.Code AS ProductCode " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,P.LongDescription AS ProductDesc " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,BCP.WorkCentreID " & vbNewLine
            ' Status, AllDay, Type and StockForecastWarning are the same constants on every row,
            ' not data read from the card.
            GetSQL_BatchCardSchedules &= " ,2 AS [Status] " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,0 AS [AllDay] " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,0 AS [Type] " & vbNewLine
            GetSQL_BatchCardSchedules &= " ,0 AS [StockForecastWarning] " & vbNewLine
            ' The Label column carries the status parameter's NumField1, or 0 when the status has
            ' no parameter row; the appointment Label mapping reads it.
            GetSQL_BatchCardSchedules &= " ,ISNULL(PSTATUS.NumField1,0) AS [Label] " & vbNewLine
            ' Formats the quantity through MONEY style 1, which adds thousands separators and two
            ' decimals, then removes ".00". For example, 1234 becomes "1,234 " followed by the UOM
            ' code, and 1234.5 stays "1,234.50". A NULL UOM code makes the whole Location NULL.
            GetSQL_BatchCardSchedules &= " ,CAST(  REPLACE(CONVERT(VARCHAR,CONVERT(MONEY,   BCP.Quantity    ),1), '.00','')    AS VARCHAR(30))+ ' ' +PUOM.Code AS [Location] " & vbNewLine

            If typLoadDetails.LoadCompletionInfo Then
                ' Both the planned and the completed quantities pass through
                ' dbo.ConvertToProductUOM. A zero planned quantity or no completion gives 0, which
                ' avoids a division by zero.
                GetSQL_BatchCardSchedules &= "  ,CAST(CASE WHEN dbo.ConvertToProductUOM(BC.ProductID, BCP.UOMID, BCP.Quantity)=0 OR ISNULL(COMPLETE.CompletedQty,0) =0 THEN "
                GetSQL_BatchCardSchedules &= "        0"
                GetSQL_BatchCardSchedules &= "        ELSE "
                GetSQL_BatchCardSchedules &= "        (COMPLETE.CompletedQty / dbo.ConvertToProductUOM(BC.ProductID, BCP.UOMID, BCP.Quantity)) * 100"
                GetSQL_BatchCardSchedules &= "   END AS INT) AS Perc"
            Else
                GetSQL_BatchCardSchedules &= " ,0 AS Perc"
            End If

            GetSQL_BatchCardSchedules &= " FROM [VALLATRO_BatchCardPlan] BCP " & vbNewLine
            If typLoadDetails.LoadCompletionInfo Then
                GetSQL_BatchCardSchedules &= " LEFT JOIN " & vbNewLine
                GetSQL_BatchCardSchedules &= " ( SELECT " + vbNewLine
                GetSQL_BatchCardSchedules &= "      BatchCardID" & vbNewLine
                GetSQL_BatchCardSchedules &= "      ,COUNT(*) AS NumEntries" & vbNewLine
                GetSQL_BatchCardSchedules &= "      ,SUM(ActualQty) AS CompletedQty" & vbNewLine
                GetSQL_BatchCardSchedules &= "      ,ShiftReportingDate" & vbNewLine
                GetSQL_BatchCardSchedules &= "      ,ShiftStartDateTime" & vbNewLine
                GetSQL_BatchCardSchedules &= "      ,ShiftID " & vbNewLine
                GetSQL_BatchCardSchedules &= "    FROM" & vbNewLine
                GetSQL_BatchCardSchedules &= "        (" & vbNewLine
                GetSQL_BatchCardSchedules &= "         SELECT" & vbNewLine
                GetSQL_BatchCardSchedules &= "            BatchCardID " & vbNewLine
                GetSQL_BatchCardSchedules &= "            , ShiftID " & vbNewLine
                GetSQL_BatchCardSchedules &= "            , SHIFTDATE.ShiftReportingDate " & vbNewLine
                GetSQL_BatchCardSchedules &= "            , SHIFTDATE.ShiftStartDateTime " & vbNewLine
                GetSQL_BatchCardSchedules &= "            , dbo.ConvertToProductUOM(COMP.ProductID, COMP.UOMID, COMP.ActualQty) AS ActualQty " & vbNewLine
                GetSQL_BatchCardSchedules &= "         FROM [VALLATRO_BatchCardCompletion] COMP " & vbNewLine
                GetSQL_BatchCardSchedules &= "         CROSS APPLY [dbo].[GetCompletionShiftDetails](CompletionDate, ShiftID) AS SHIFTDATE " & vbNewLine
                ' Reversed completions, and completions that reverse another one, are excluded,
                ' and only positive quantities are summed.
                GetSQL_BatchCardSchedules &= "         WHERE(IsReversed = 0 And ReverseCompletionID = 0) " & vbNewLine
                GetSQL_BatchCardSchedules &= "         AND COMP.CompletionDate <= @EndCompletionDate" & vbNewLine
                GetSQL_BatchCardSchedules &= "         AND Comp.CompletionDate >= @StartCompletionDate" & vbNewLine
                GetSQL_BatchCardSchedules &= "         AND (ShiftReportingDate <= @EndDate) " & vbNewLine
                GetSQL_BatchCardSchedules &= "         AND (ShiftReportingDate >= @StartDate) " & vbNewLine
                GetSQL_BatchCardSchedules &= "         AND COMP.ActualQty > 0 " & vbNewLine
                GetSQL_BatchCardSchedules &= "        ) AS CompLines " & vbNewLine
                ' Groups the completions per batch card, shift and shift day, so each plan row
                ' joins to at most one total.
                GetSQL_BatchCardSchedules &= "   GROUP BY ShiftReportingDate, ShiftStartDateTime, BatchCardID, ShiftID " & vbNewLine
                GetSQL_BatchCardSchedules &= " ) AS COMPLETE " & vbNewLine
                ' A plan row matches a total only for the same shift ID, the same calendar day of
                ' shift start and the same batch card.
                GetSQL_BatchCardSchedules &= " ON COMPLETE.ShiftID = BCP.ShiftID " & vbNewLine
                GetSQL_BatchCardSchedules &= " AND DATEDIFF(d,COMPLETE.ShiftStartDateTime,BCP.ShiftStartDate)=0 " & vbNewLine
                GetSQL_BatchCardSchedules &= " AND COMPLETE .BatchCardID = BCP.BatchCardID " & vbNewLine

            End If

            GetSQL_BatchCardSchedules &= " LEFT JOIN Param PUOM ON PUOM.ID = BCP.UOMID " & vbNewLine
            GetSQL_BatchCardSchedules &= " LEFT JOIN [VALLATRO_BatchCard] BC ON BC.ID = BCP.BatchCardID " & vbNewLine
            GetSQL_BatchCardSchedules &= " LEFT JOIN [VALLATRO_BatchCard] TOPBC ON TOPBC.ID = BC.TopMostBatchCardID " & vbNewLine
            GetSQL_BatchCardSchedules &= " LEFT JOIN Param PSTATUS ON PSTATUS.ID = BC.StatusID " & vbNewLine
            GetSQL_BatchCardSchedules &= " LEFT JOIN [Product] P ON P.ID = BC.ProductID " & vbNewLine
            GetSQL_BatchCardSchedules &= " LEFT JOIN [VALLATRO_Formula] FORM ON FORM.ID = BC.FormulaID " & vbNewLine
            GetSQL_BatchCardSchedules &= " LEFT JOIN [MFG_WorkCentre] WC ON WC.ID = BCP.WorkCentreID " & vbNewLine
            GetSQL_BatchCardSchedules &= " LEFT JOIN [Shift] ON Shift.ID = BCP.ShiftID " & vbNewLine
            GetSQL_BatchCardSchedules &= " WHERE " & vbNewLine
            ' The window is inclusive at both ends and tests only the plan's BatchDateTime, so a
            ' plan starting just before LoadedFrom is left out even if it runs into the window.
            GetSQL_BatchCardSchedules &= "    BCP.BatchDateTime BETWEEN @StartDate AND @EndDate " & vbNewLine
            GetSQL_BatchCardSchedules &= sStatusFilter

            If sWorkCentreFilter <> "" Then
                GetSQL_BatchCardSchedules &= " AND BCP.WorkCentreID IN (" & sWorkCentreFilter & ") "
            End If
            GetSQL_BatchCardSchedules &= " ) AS BatchSchedule " & vbNewLine
            ' Sorted by work centre and then start time, so each resource's appointments come out
            ' in time order.
            GetSQL_BatchCardSchedules &= " ORDER BY " & vbNewLine
            GetSQL_BatchCardSchedules &= "    WorkCentreID, StartTime " & vbNewLine


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Lists active work centres that have a work-centre-type parameter with a non-empty code and
    ''' whose linked YESNO flag, read through the type's NumField1, is 0 or missing. They are
    ''' ordered by the type's Numfield5 and then by the centre's ReportSequence.
    ''' </summary>
    Private Function GetSQL_SelectedWorkCentres() As String

        GetSQL_SelectedWorkCentres = String.Empty

        Try

            GetSQL_SelectedWorkCentres = " SELECT " & vbNewLine
            GetSQL_SelectedWorkCentres &= "   WC.ID " & vbNewLine
            GetSQL_SelectedWorkCentres &= "   ,WC.Code " & vbNewLine
            GetSQL_SelectedWorkCentres &= "   ,WC.Description " & vbNewLine
            GetSQL_SelectedWorkCentres &= "   ,ISNULL(P_Type.ID,0) AS WorkCentreTypeID " & vbNewLine
            GetSQL_SelectedWorkCentres &= "   ,ISNULL(P_Type.Code,'') AS WorkCentreTypeCode " & vbNewLine
            GetSQL_SelectedWorkCentres &= "   ,ISNULL(P_Type.Description,'') AS WorkCentreTypeDesc " & vbNewLine
            GetSQL_SelectedWorkCentres &= "   ,ISNULL(P_PNSLYN.Numfield1,0) AS NonSpecificLabour " & vbNewLine
            ' ParentID is always NULL, so no resource hierarchy is formed.
            GetSQL_SelectedWorkCentres &= "   ,NULL AS ParentID " & vbNewLine
            GetSQL_SelectedWorkCentres &= " FROM [MFG_WorkCentre] WC " & vbNewLine
            GetSQL_SelectedWorkCentres &= " LEFT JOIN Param P_Type on P_Type.ID = TypeID AND P_Type.Param = 'WORK_CENTRE_TYPE'  " & vbNewLine
            GetSQL_SelectedWorkCentres &= " LEFT JOIN Param P_PNSLYN ON P_PNSLYN.ID = P_Type.NumField1 AND P_PNSLYN.Param = 'YESNO'  " & vbNewLine
            GetSQL_SelectedWorkCentres &= " LEFT JOIN Param P_RWCYN ON P_RWCYN.ID = P_Type.NumField2 AND P_RWCYN.Param = 'YESNO'  " & vbNewLine
            GetSQL_SelectedWorkCentres &= " WHERE " & vbNewLine
            GetSQL_SelectedWorkCentres &= "    WC.Active = 1 " & vbNewLine
            GetSQL_SelectedWorkCentres &= "    AND " & vbNewLine
            GetSQL_SelectedWorkCentres &= "    ISNULL(P_PNSLYN.Numfield1,0)=0 " & vbNewLine
            GetSQL_SelectedWorkCentres &= "    AND " & vbNewLine
            GetSQL_SelectedWorkCentres &= "    ISNULL(P_Type.Code,'')<>'' " & vbNewLine
            GetSQL_SelectedWorkCentres &= " ORDER BY P_Type.Numfield5, WC.ReportSequence " & vbNewLine

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try
    End Function

#End Region

#Region "Work Centres"

    ''' <summary>
    ''' A positive MasterBatchID rebuilds the master-batch lists. Zero or less clears them, so
    ''' GetWorkCentreQuery falls back to the criteria's own work centres.
    ''' </summary>
    Private Sub PrepareForMasterBatch()

        Try
            If MasterBatchID > 0 Then
                ' The lists are replaced only when rows come back. If the master batch has no
                ' batch cards, or no active links, the previous master batch's lists stay in
                ' place.
                If GetAllFMWorkCentresPossible(MasterBatchID) Then
                End If
            Else
                _dicMBFMWCs.Clear()
                _glAllMBWorkCentres.Clear()
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Collects the active formula/work-centre rows for every batch card in the master batch tree.
    ''' They are grouped by formula ID in the master-batch dictionary, and each distinct work centre
    ''' is added once to the ID list. The method returns False only when an exception is caught;
    ''' finding nothing still returns True.
    ''' </summary>
    Private Function GetAllFMWorkCentresPossible(lMasterBatchID As Long) As Boolean

        Try
            Dim sBatchCardIDs As String = String.Empty
            Dim sSQLMain As String = String.Empty

            ' FillListOfAllBatches fills sBatchCardIDs through ByRef as the comma list that goes
            ' inside the IN clause below.
            clsMasterBatchPlanning.FillListOfAllBatches(lMasterBatchID, _typConnection, False, sBatchCardIDs)
            If sBatchCardIDs = "" Then
                Exit Try
            End If

            sSQLMain = " SELECT "
            sSQLMain &= " BC.ID AS BatchCardID "
            sSQLMain &= " ,FMWC.* "
            sSQLMain &= " FROM VALLATRO_BatchCard BC "
            sSQLMain &= " LEFT JOIN VALLATRO_FMWorkCentre FMWC ON FMWC.FormulaID = BC.FormulaID  "
            sSQLMain &= " WHERE "
            ' Testing FMWC.Active in the WHERE clause drops batch cards with no active link, so
            ' the LEFT JOIN acts like an inner join.
            sSQLMain &= " FMWC.Active = 1 "
            sSQLMain &= " AND "
            sSQLMain &= " BC.ID IN (" & sBatchCardIDs & ") "

            Dim dtsFMWCs As DataSet = _typConnection.dbcConnector.GetDataSet(sSQLMain)
            ' Any result other than False, meaning rows present, leaves the existing lists
            ' untouched and returns True.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsFMWCs)
                Case TrueFalseErrorType.Neither
                    Exit Try
                Case TrueFalseErrorType.False
                Case TrueFalseErrorType.True
                    Exit Try
                Case TrueFalseErrorType.Error
                    Exit Try
            End Select

            ' The clearing happens only after the rows have arrived, so a failed or empty query
            ' never leaves the lists half-built.
            _dicMBFMWCs.Clear()
            _glAllMBWorkCentres.Clear()

            For i As Integer = 0 To dtsFMWCs.Tables(0).Rows.Count - 1
                Dim typFMWorkCentre As cls_VALLATRO_FMWorkCentre = clsFMWorkCentre.Populate_VALLATRO_FMWorkCentre(dtsFMWCs, _typConnection, i)

                If _dicMBFMWCs.Keys.Contains(typFMWorkCentre.FormulaID) Then
                    _dicMBFMWCs(typFMWorkCentre.FormulaID).Add(typFMWorkCentre)
                Else
                    Dim glTemp As New List(Of cls_VALLATRO_FMWorkCentre)
                    glTemp.Add(typFMWorkCentre)
                    _dicMBFMWCs.Add(typFMWorkCentre.FormulaID, glTemp)
                End If

                ' List.Contains keeps the ID list distinct; for example, work centres 12, 15 and
                ' 12 in that order give 12 and 15.
                If Not _glAllMBWorkCentres.Contains(typFMWorkCentre.WorkCentreID) Then
                    _glAllMBWorkCentres.Add(typFMWorkCentre.WorkCentreID)
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Loads every active formula/work-centre row, grouped by formula ID. Only the False case,
    ''' meaning rows present, clears and refills the dictionary; an empty or failed query keeps the
    ''' existing contents, which are empty on first load.
    ''' </summary>
    Private Sub LoadAllFMWorkCentres()
        Try

            Dim sSQLMain As String = String.Empty

            sSQLMain = " SELECT "
            sSQLMain &= " * "
            sSQLMain &= " FROM VALLATRO_FMWorkCentre  "
            sSQLMain &= " WHERE "
            sSQLMain &= "    Active = 1 "
            ' Ordering by FormulaID and then WorkCentreID keeps each formula's list in ascending
            ' work-centre order.
            sSQLMain &= "    ORDER BY FormulaID, WorkCentreID "

            Dim dtsFMWCs As DataSet = _typConnection.dbcConnector.GetDataSet(sSQLMain)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsFMWCs)
                Case TrueFalseErrorType.Neither
                Case TrueFalseErrorType.False
                    _dicAllFMWCs.Clear()

                    For i As Integer = 0 To dtsFMWCs.Tables(0).Rows.Count - 1
                        Dim typFMWorkCentre As cls_VALLATRO_FMWorkCentre = clsFMWorkCentre.Populate_VALLATRO_FMWorkCentre(dtsFMWCs, _typConnection, i)

                        If _dicAllFMWCs.Keys.Contains(typFMWorkCentre.FormulaID) Then
                            _dicAllFMWCs(typFMWorkCentre.FormulaID).Add(typFMWorkCentre)
                        Else
                            Dim glTemp As New List(Of cls_VALLATRO_FMWorkCentre)
                            glTemp.Add(typFMWorkCentre)
                            _dicAllFMWCs.Add(typFMWorkCentre.FormulaID, glTemp)
                        End If

                    Next

                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.Error
            End Select


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' True when GetMatchingFMWorkCentre finds a row with a positive ID. With no match, that method
    ''' returns a freshly created object, and its ID is what gets tested here.
    ''' </summary>
    Public Function CanFormulaGoInWorkCentre(FormulaID As Long, WorkCentreID As Long) As Boolean
        CanFormulaGoInWorkCentre = False

        Try

            If GetMatchingFMWorkCentre(FormulaID, WorkCentreID).ID > 0 Then
                CanFormulaGoInWorkCentre = True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns the cached list itself, not a copy, so changes made by a caller alter the cache. An
    ''' unknown formula gives a new empty list and writes a debug line.
    ''' </summary>
    Public Function GetAllMatchingWorkCentres(lFormulaID As Long) As List(Of cls_VALLATRO_FMWorkCentre)
        GetAllMatchingWorkCentres = New List(Of cls_VALLATRO_FMWorkCentre)

        Try


            If Not _dicAllFMWCs.Keys.Contains(lFormulaID) Then
                clsCommonFunctions.DebugWriteline("Error Formula ID missing - perhaps none active for this formula ID " & lFormulaID.ToString)
                Exit Try
            Else
                GetAllMatchingWorkCentres = _dicAllFMWCs(lFormulaID)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Function

    ''' <summary>
    ''' Looks only in the cache loaded at initialisation. It returns the first row for the formula
    ''' with the given work centre, or a new empty object when there is none, and never returns
    ''' Nothing.
    ''' </summary>
    Public Function GetMatchingFMWorkCentre(FormulaID As Long, WorkCentreID As Long) As cls_VALLATRO_FMWorkCentre
        GetMatchingFMWorkCentre = New cls_VALLATRO_FMWorkCentre

        Try

            If _dicAllFMWCs.Keys.Contains(FormulaID) Then
                Dim fmwc As cls_VALLATRO_FMWorkCentre = _dicAllFMWCs(FormulaID).Find(Function(x As cls_VALLATRO_FMWorkCentre) x.WorkCentreID = WorkCentreID)
                If fmwc IsNot Nothing Then
                    GetMatchingFMWorkCentre = fmwc
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Function

    ''' <summary>
    ''' Builds the comma list used inside the IN clauses. The master batch's work centres win when
    ''' there are any; otherwise the criteria's LoadWorkCentres are used, for example {12, 15} gives
    ''' "12,15". An empty result makes callers leave the work-centre filter out.
    ''' </summary>
    Private Function GetWorkCentreQuery(ByRef typLoadDetails As GanttDataLoadCriteria) As String
        GetWorkCentreQuery = String.Empty

        Try
            If _glAllMBWorkCentres IsNot Nothing AndAlso _glAllMBWorkCentres.Count > 0 Then
                GetWorkCentreQuery = String.Join(",", _glAllMBWorkCentres.Select(Function(x) x.ToString).ToArray)
            Else
                GetWorkCentreQuery = String.Join(",", typLoadDetails.LoadWorkCentres.Select(Function(x) x.ToString).ToArray)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Function

    ''' <summary>
    ''' sFilterIDs must already include the parentheses, for example "(3,7)", which gives the filter
    ''' " [ID] IN (3,7)". An empty string removes the filter, and RefreshData then reloads the
    ''' storage.
    ''' </summary>
    Public Function FilterResources(ByRef xtraStorage As DevExpress.XtraScheduler.SchedulerStorage, sFilterIDs As String) As Boolean

        FilterResources = False

        Try
            If sFilterIDs = "" Then
                xtraStorage.Resources.Filter = ""
            Else
                xtraStorage.Resources.Filter = " [ID] IN " & sFilterIDs
            End If
            xtraStorage.RefreshData()

            FilterResources = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Function

#End Region

#Region "Shift Details"

    ''' <summary>
    ''' Checks shifts in ascending ID order with clsShift.DoesShiftRunAtThisTime and returns the
    ''' first that runs at the given moment, or a new empty cls_Shift when none does.
    ''' </summary>
    Public Function GetMatchingShift(dtForDateTime As Date) As cls_Shift
        GetMatchingShift = New cls_Shift

        Try
            For Each i As Long In _glAllShifts.Keys
                If clsShift.DoesShiftRunAtThisTime(_glAllShifts(i), dtForDateTime, _typConnection) Then
                    GetMatchingShift = _glAllShifts(i)
                    Exit Try
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Function

    ''' <summary>
    ''' The whole dictionary is replaced by the one returned from clsShift.GetAllShifts; if that
    ''' call throws, the previous shifts stay.
    ''' </summary>
    Private Sub LoadAllShifts()
        Try
            _glAllShifts = clsShift.GetAllShifts(_typConnection)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try
    End Sub

#End Region

#Region "xtra Calendar Setup"

    ''' <summary>
    ''' Rebuilds the appointment labels from the BATCH_CARD_STATUS parameters, one label per status,
    ''' named by its description and coloured from RowBackColour. The rows are read in ascending
    ''' NumField1 order.
    ''' </summary>
    Private Sub LoadAppointmentLabels()
        Try

            Dim sSQL As String = String.Empty

            ' Labels are cleared before the query, so a failed or empty query leaves the storage
            ' with no labels.
            _xtraStorage.Appointments.Labels.Clear()

            sSQL = " SELECT "
            sSQL &= " ID "
            sSQL &= " ,Code "
            sSQL &= " ,Description "
            sSQL &= " ,RowBackColour "
            ' Cancelled (-1) is the one status below the label indices; it takes label 0.
            sSQL &= " ,CASE WHEN NumField1 = " & CInt(eBatchCardStatus.Cancelled) & " THEN 0 ELSE NumField1 END AS NumField1 "
            sSQL &= " FROM Param WHERE Param = 'BATCH_CARD_STATUS'"
            sSQL &= " ORDER BY NumField1 "

            Dim typDataSet As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case _typConnection.dbcConnector.DatasetIsEmpty(typDataSet)
                Case TrueFalseErrorType.Neither
                    Exit Try
                Case TrueFalseErrorType.False
                    For Each drvLabel As DataRowView In typDataSet.Tables(0).DefaultView

                        Dim NewLabel As DevExpress.XtraScheduler.AppointmentLabel = _xtraStorage.Appointments.Labels.CreateNewLabel(drvLabel("Description"))
                        NewLabel.Color = clsCommonFunctions.GetColour(drvLabel("RowBackColour"), _typConnection)
                        NewLabel.MenuCaption = drvLabel("Description")
                    Next
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.Error

            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a fragment starting with AND, so it must follow an existing WHERE condition. For
    ''' example, prefix "BC." and statuses {1, 3} give " AND BC. StatusID IN (1,3) ". Nothing or an
    ''' empty list gives an empty string, meaning no status filter.
    ''' </summary>
    Private Function GetStatusQuery(ByRef typLoadDetails As GanttDataLoadCriteria, sTablePrefix As String) As String

        GetStatusQuery = String.Empty

        Try
            If typLoadDetails.LoadBatchCardStatus IsNot Nothing AndAlso typLoadDetails.LoadBatchCardStatus.Count > 0 Then
                GetStatusQuery = " AND " & sTablePrefix & " StatusID IN ("
                GetStatusQuery &= String.Join(",", typLoadDetails.LoadBatchCardStatus.Select(Function(x) x.ToString).ToArray)
                GetStatusQuery &= ") "
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Function

#End Region

#Region "Background Thread"

#Region "Background Worker"

    ''' <summary>
    ''' DoWork runs on a thread-pool thread. The worker accepts one job at a time, so StartNewThread
    ''' refuses to start another while this one is busy.
    ''' </summary>
    Private WithEvents oBackWorker As New BackgroundWorker

    ''' <summary>
    ''' Set by RaiseEvent_DataNeedsLoaded and cleared by RaiseEvent_FreshDataLoaded; AsyncReloadData
    ''' returns without loading while it is set.
    ''' </summary>
    Private _bDataThreadStarted As Boolean = False
    ''' <summary>
    ''' Set when a forced reload is requested and cleared once the worker has started it; it stays
    ''' True when the worker was busy.
    ''' </summary>
    Private _bRefreshWaiting As Boolean = False

    ''' <summary>
    ''' FreshDataLoaded and DataBeingLoaded are raised from the worker thread, so handlers that
    ''' touch controls must marshal to the UI thread.
    ''' </summary>
    Public Event FreshDataLoaded(ByRef typIntervalDetail As GanttDataLoadCriteria)
    Public Event SingleDayLoaded()
    Public Event DataBeingLoaded(ByRef typIntervalDetail As GanttDataLoadCriteria)
    Private Sub RaiseEvent_SingleDayLoaded(typConnection As IConnectionVars)
        Try

            RaiseEvent SingleDayLoaded()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Sub
    ''' <summary>
    ''' Marks a load as started before announcing it, so a second AsyncReloadData running in between
    ''' sees the flag.
    ''' </summary>
    Private Sub RaiseEvent_DataNeedsLoaded(ByRef typIntervalDetail As GanttDataLoadCriteria, typConnection As IConnectionVars)
        Try
            _bDataThreadStarted = True

            RaiseEvent DataBeingLoaded(typIntervalDetail)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Clears the started flag before raising the event, so a handler that requests more data is
    ''' not refused by the flag.
    ''' </summary>
    Private Sub RaiseEvent_FreshDataLoaded(ByRef typIntervalDetail As GanttDataLoadCriteria, typConnection As IConnectionVars)
        Try
            _bDataThreadStarted = False

            RaiseEvent FreshDataLoaded(typIntervalDetail)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns False when the worker is already busy, and the request is dropped rather than
    ''' queued, so the caller must ask again later. Returns True once the job has been handed to the
    ''' worker; the work itself happens on the worker thread.
    ''' </summary>
    Public Function StartNewThread(ByRef typIntervalDetail As GanttDataLoadCriteria, typConnection As IConnectionVars) As Boolean
        Try

            If typIntervalDetail.ForceReload Then
                _bRefreshWaiting = True
            End If

            If oBackWorker.IsBusy Then
                Return False
            End If
            oBackWorker.RunWorkerAsync(typIntervalDetail)

            If typIntervalDetail.ForceReload Then
                _bRefreshWaiting = False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try
        Return False

    End Function

    ' This method will run on a separate thread.
    Private Sub oBackWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles oBackWorker.DoWork

        AsyncLoadThreaded(e.Argument)
        ' The criteria argument is passed on as the worker's result after AsyncLoadThreaded has
        ' filled in its datasets.
        e.Result = e.Argument

    End Sub
    ' This method will run on the main thread.
    Private Sub oBackWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles oBackWorker.RunWorkerCompleted
    End Sub


    ''' <summary>
    ''' Runs on the worker thread; a real reload stamps LastDataLoadTime, and any other outcome
    ''' clears ForceReload on the criteria.
    ''' </summary>
    Private Sub AsyncLoadThreaded(o As Object)
        Try

            Dim typIntervalDetail As GanttDataLoadCriteria = CType(o, GanttDataLoadCriteria)

            If AsyncReloadData(typIntervalDetail) Then
                _LastDataLoadTime = Now
            Else
                typIntervalDetail.ForceReload = False
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try


    End Sub

    ''' <summary>
    ''' Decides whether the request needs fresh data, widens the loaded window if so, and loads. It
    ''' returns True only after a full load. It returns False when nothing needed reloading, when
    ''' another load is flagged as running, or when an exception is caught.
    ''' </summary>
    Private Function AsyncReloadData(ByRef typIntervalDetail As GanttDataLoadCriteria) As Boolean
        AsyncReloadData = False
        Dim bReLoadDates As Boolean = False
        Dim bDataReloadRequired As Boolean = False

        Try

            bDataReloadRequired = False

            If Not typIntervalDetail.ForceReload Then
                ' Without ForceReload, a reload is needed unless both From and To lie strictly
                ' inside the loaded window; a boundary exactly equal to LoadedFrom or LoadedTo
                ' also triggers one.
                If Not (typIntervalDetail.From < typIntervalDetail.LoadedTo And typIntervalDetail.From > typIntervalDetail.LoadedFrom And
                        typIntervalDetail.To < typIntervalDetail.LoadedTo And typIntervalDetail.To > typIntervalDetail.LoadedFrom) AndAlso
                        Not (typIntervalDetail.From < typIntervalDetail.LoadedTo And typIntervalDetail.From > typIntervalDetail.LoadedFrom And
                        typIntervalDetail.To < typIntervalDetail.LoadedTo And typIntervalDetail.To > typIntervalDetail.LoadedFrom) Then
                    bDataReloadRequired = True
                    If bReLoadDates And typIntervalDetail.LoadCompletionInfo Then
                        typIntervalDetail.LoadedFrom = typIntervalDetail.From.AddDays(-7).Date
                        typIntervalDetail.LoadedTo = typIntervalDetail.To.AddDays(14).Date
                    Else
                        ' The new window is 30 days either side, cut to midnight. For example, a
                        ' request from day 100 at 12:00 to day 107 loads day 70 at 00:00 to day
                        ' 137 at 00:00.
                        typIntervalDetail.LoadedFrom = typIntervalDetail.From.AddDays(-30).Date
                        typIntervalDetail.LoadedTo = typIntervalDetail.To.AddDays(30).Date
                    End If

                End If
            Else
                bDataReloadRequired = True
                ' A forced reload only widens the window. LoadedFrom moves when it is later than
                ' From, or is unset (year 1 or earlier), and LoadedTo likewise. For example, with
                ' day 70 to day 137 loaded and a request for day 60 to day 80, the window becomes
                ' day 30 to day 137.
                If typIntervalDetail.LoadedFrom.Subtract(typIntervalDetail.From).TotalDays > 0 Or typIntervalDetail.LoadedFrom.Year <= 1 Then
                    typIntervalDetail.LoadedFrom = typIntervalDetail.From.AddDays(-30).Date
                End If
                If typIntervalDetail.LoadedTo.Subtract(typIntervalDetail.To).TotalDays < 0 Or typIntervalDetail.LoadedTo.Year <= 1 Then
                    typIntervalDetail.LoadedTo = typIntervalDetail.To.AddDays(30).Date
                End If

            End If

            If Not bDataReloadRequired Then
                ' Except finds requested statuses or work centres that were not in the last load;
                ' removing items alone does not trigger a reload.
                If typIntervalDetail.LoadBatchCardStatus.Except(typIntervalDetail.LoadedBatchCardStatus).ToList.Count > 0 Then
                    bDataReloadRequired = True
                End If

                If typIntervalDetail.LoadWorkCentres.Except(typIntervalDetail.LoadedWorkCentres).ToList.Count > 0 Then
                    bDataReloadRequired = True
                End If

                ' Switching dependencies or completion info on forces a reload, while switching
                ' them off does not, because the data already loaded covers the smaller need.
                If typIntervalDetail.LoadDependencies And Not typIntervalDetail.LoadedDependencies Then
                    bDataReloadRequired = True
                End If

                If typIntervalDetail.LoadCompletionInfo And Not typIntervalDetail.LoadedCompletionInfo Then
                    bDataReloadRequired = True
                End If
            End If

            If bDataReloadRequired Then
                ' A From earlier than 1900 means no range was set, so the displayed range takes
                ' the whole loaded window.
                If typIntervalDetail.From.Year < 1900 Then
                    typIntervalDetail.From = typIntervalDetail.LoadedFrom
                    typIntervalDetail.To = typIntervalDetail.LoadedTo
                End If
                ' When another load is flagged as running, nothing is loaded, although the Loaded
                ' window above may already have been changed.
                If _bDataThreadStarted Then Return False
                RaiseEvent_DataNeedsLoaded(typIntervalDetail, _typConnection)
                LoadAllData(typIntervalDetail)
                RaiseEvent_FreshDataLoaded(typIntervalDetail, _typConnection)
                Return True
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Function

    ''' <summary>
    ''' Fetches the schedules and dependencies for the current criteria whatever LoadDependencies
    ''' says, and returns True even when an exception was logged.
    ''' </summary>
    Private Function LoadSingleDayData(ByRef typIntervalDetail As GanttDataLoadCriteria) As Boolean
        Try

            typIntervalDetail.dtsBCSchedules = GetBatchesDataset(typIntervalDetail)
            typIntervalDetail.dtsDependencies = GetDependenciesDataset(typIntervalDetail)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Fills the criteria's datasets and then copies the request settings into the Loaded* fields,
    ''' which AsyncReloadData compares against next time. The method returns True even after a
    ''' logged exception. If the exception happens before the copies, the old Loaded* values stay,
    ''' so the next request reloads again.
    ''' </summary>
    Private Function LoadAllData(ByRef typIntervalDetail As GanttDataLoadCriteria) As Boolean
        Try

            ' The resource dataset is reused when present, so it is queried only once per criteria
            ' object unless it is cleared.
            If typIntervalDetail.dtsWCResource Is Nothing OrElse
                    typIntervalDetail.dtsWCResource.Tables.Count = 0 Then
                typIntervalDetail.dtsWCResource = GetResourceDataset()
            End If

            typIntervalDetail.dtsBCSchedules = GetBatchesDataset(typIntervalDetail)

            ' When dependencies are not requested, dtsDependencies keeps whatever it held before.
            If typIntervalDetail.LoadDependencies Then
                typIntervalDetail.dtsDependencies = GetDependenciesDataset(typIntervalDetail)
            End If
            typIntervalDetail.LoadedDependencies = typIntervalDetail.LoadDependencies
            typIntervalDetail.LoadedCompletionInfo = typIntervalDetail.LoadCompletionInfo
            ' Cleared before AddRange so that the recorded lists copy the request exactly instead
            ' of growing with every load.
            typIntervalDetail.LoadedBatchCardStatus.Clear()
            typIntervalDetail.LoadedBatchCardStatus.AddRange(typIntervalDetail.LoadBatchCardStatus)
            typIntervalDetail.LoadedWorkCentres.Clear()
            typIntervalDetail.LoadedWorkCentres.AddRange(typIntervalDetail.LoadWorkCentres)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Signature matching SetDataToControl, so the method can pass itself to Control.Invoke.
    ''' </summary>
    Public Delegate Sub Delegete_SetDataToControl(ByRef typIntervalDetail As GanttDataLoadCriteria)
    Private Sub SetDataToControl(ByRef typIntervalDetail As GanttDataLoadCriteria)
        Try
            ' When called off the UI thread, the method calls itself again on the control's
            ' thread; Invoke blocks the worker until that call returns.
            If _xtraCalendar.InvokeRequired Then
                Dim d As New Delegete_SetDataToControl(AddressOf SetDataToControl)
                _xtraCalendar.Invoke(d, New Object() {typIntervalDetail})
            Else
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Sub

#End Region

#End Region

#Region "Get Filter state for batch"

#Region "Public"

    ''' <summary>
    ''' Hands the removal to the cache and returns the cache's answer, or False when an exception is
    ''' logged.
    ''' </summary>
    Public Function RemoveFromStockForecastCache(lProductID As Long) As Boolean
        Try
            Return _typStockWarningCache.RemoveFromCache(lProductID, _typConnection)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try
        Return False
    End Function

    Public Function IsInStockForecastCache(lProductID As Long, dtOnDate As Date) As Boolean
        Try
            ' Uses the cache's default indexed property with product, date and connection as
            ' arguments.
            Return _typStockWarningCache(lProductID, dtOnDate, _typConnection)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try
        Return False
    End Function

    ''' <param name="glResultShortfall">Any shortfall due to low stock for a particular manufacture</param>
    Public Function GetStockForecastWarning(lProductID As Long, dtOnDate As Date, ByRef bPossibleLowStock As Boolean, Optional ByRef glResultShortfall As List(Of cls_StockForecastWarningCacheLine) = Nothing) As Boolean

        GetStockForecastWarning = False

        Try
            bPossibleLowStock = False
            ' These fields are the background thread's inputs, because the thread's entry method
            ' takes no argument.
            _lGetForecastProductID = lProductID
            _lGetForecastWarehouseID = 1
            ' The forecast runs to midnight six months after the requested day; AddMonths clamps
            ' to the month's length, so a 31st whose sixth following month has 30 days lands on
            ' the 30th.
            _dtForecastDate = dtOnDate.Date.AddMonths(6)

            If _typStockWarningCache.SearchForStockForecastWarning(lProductID, dtOnDate, _typConnection) Then
                GetStockForecastWarning = True
                Dim glResults As List(Of cls_StockForecastWarningCacheLine) _
                    = _typStockWarningCache.CollectStockForecastResults(lProductID, dtOnDate, _typConnection)

                If glResults IsNot Nothing AndAlso glResults.Count > 0 Then
                    bPossibleLowStock = True
                End If

                If glResultShortfall Is Nothing Then glResultShortfall = New List(Of cls_StockForecastWarningCacheLine)
                glResultShortfall = glResults
            Else

                ' While a forecast thread is still alive, the miss is only written to the debug
                ' output and no second thread starts; the request is not queued.
                If _thrProcessDataThread IsNot Nothing AndAlso _thrProcessDataThread.IsAlive Then
                    clsCommonFunctions.DebugWriteline("Busy thread")

                    Exit Try
                End If
                _thrProcessDataThread = New Threading.Thread(AddressOf GetProductForecastDataView)
                ' A background thread does not keep the process alive if the application exits
                ' during a forecast.
                _thrProcessDataThread.IsBackground = True
                _thrProcessDataThread.Start()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Function

#End Region

#Region "Private"

    ''' <summary>
    ''' Cache of stock-forecast shortfall lines per product and date; searched on the caller's
    ''' thread and filled by the forecast thread.
    ''' </summary>
    Private _typStockWarningCache As New clsStockWarningCache

    Private _thrProcessDataThread As Threading.Thread
    Private _bAbortStockForecast As Boolean
    ''' <summary>
    ''' WithEvents lets the two handlers below pass the forecast's progress events on to this
    ''' class's subscribers.
    ''' </summary>
    Private WithEvents _typForecast As New clsStockForecast
    Private _lGetForecastProductID As Long
    Private _lGetForecastWarehouseID As Long
    Private _dtForecastDate As Date

    ''' <summary>
    ''' Thread entry point. It runs the forecast for the stored product and warehouse, passing the
    ''' forecast date as all three of its date arguments, and merges the resulting view into the
    ''' cache under that product and date.
    ''' </summary>
    Private Sub GetProductForecastDataView()

        Try
            _bAbortStockForecast = False
            Dim dvTemp As DataView = _typForecast.GetForecastData(_lGetForecastProductID, 0, 0, _lGetForecastWarehouseID, 0, _dtForecastDate, _dtForecastDate, _dtForecastDate,
                False, False, False, True, False, False, False, False, False, 0, 0, True, False, Nothing, False, True, Nothing, _typConnection)
            _typStockWarningCache.MergeDataViewIntoCache(_lGetForecastProductID, _dtForecastDate, dvTemp, _typConnection)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Sub

#End Region

#Region "Events from Forecast Class"

    Public Event StockForecastNumRecordsAffected(sender As Object, e As clsStockForecast.StockForecastRecordArgs)
    ''' <summary>
    ''' Re-raises the forecast's record-count event unchanged, on whichever thread the forecast
    ''' raised it.
    ''' </summary>
    Private Sub _typForecast_NumRecordsAffected(sender As Object, e As clsStockForecast.StockForecastRecordArgs) Handles _typForecast.NumRecordsAffected

        Try
            RaiseEvent StockForecastNumRecordsAffected(sender, e)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Sub

    Public Event StockForecastRecordProcessed(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Re-raises the forecast's per-record progress event unchanged, so callers need no reference
    ''' to the forecast object.
    ''' </summary>
    Private Sub _typForecast_RecordProcessed(sender As Object, e As EventArgs) Handles _typForecast.RecordProcessed

        Try
            RaiseEvent StockForecastRecordProcessed(sender, e)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

    End Sub

#End Region

#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' Makes repeated Dispose calls do nothing after the first.
    ''' </summary>
    Private disposedValue As Boolean = False ' To detect redundant calls

    ''' <summary>
    ''' When called from Dispose, it asks the forecast object to abort through the connection and
    ''' disposes the stock-warning cache; later calls skip the cleanup because disposedValue is
    ''' already True.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _typForecast.AbortProcess(_typConnection)
                _typStockWarningCache.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
