''' <summary>
''' Re-sequences the batch card plan rows of one work centre shift so that they run back to back
''' from the shift start, and saves them if any start time moved. TidyShiftPlan calls LoadShiftPlan,
''' which calls CheckIncomingParameters to validate the ShiftStartDate, WorkCentreID and ShiftID
''' selectors and then fills the shared _gltypShiftPlan list from the database. The tidy loop then
''' rewrites each row's BatchDateTime in list order and counts how many differed, and NumberChanges
''' reports that count. The selectors must be set before the parameterless overload is called.
''' </summary>
Public Class clsShiftPlanning

#Region "   Declarations"
    Private _dtShiftStartDate As Date?
    Private _lWorkCentreID As Long
    Private _lShiftID As Long
    Private _lNumTimeChanges As Long
    Private _gltypShiftPlan As New List(Of clsPlanMoveScheduledItems.clsBatchesToMove.clsFullPlanDetail)
#End Region

#Region "   Properties"
    Public Property ShiftStartDate As Date?
        Get
            Return _dtShiftStartDate
        End Get
        Set(ByVal Value As Date?)
            _dtShiftStartDate = Value
        End Set
    End Property
    Public Property WorkCentreID As Long
        Get
            Return _lWorkCentreID
        End Get
        Set(ByVal Value As Long)
            _lWorkCentreID = Value
        End Set
    End Property
    Public Property ShiftID As Long
        Get
            Return _lShiftID
        End Get
        Set(ByVal Value As Long)
            _lShiftID = Value
        End Set
    End Property
    Public ReadOnly Property NumberChanges As Long
        Get
            Return _lNumTimeChanges
        End Get
    End Property
#End Region

#Region "   Public Class"
    Public Class clsShiftToTidy
        Public dtShiftStart As Date
        Public lWarehouseID As Long
        Public lWorkCentreID As Long
        Public lShiftID As Long
    End Class
#End Region

#Region "   Public Functions"
    ''' <summary>
    ''' Stores the arguments in the selector properties, so they persist on the instance after the
    ''' call, and then runs the parameterless overload.
    ''' </summary>
    Public Function TidyShiftPlan(ByVal dShiftStartDate As Date, ByVal lWorkCentreID As Long, ByVal lShiftID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            ShiftStartDate = dShiftStartDate
            WorkCentreID = lWorkCentreID
            ShiftID = lShiftID
            Return TidyShiftPlan(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns False when loading fails, when a write fails, or when an exception is caught; in
    ''' those cases NumberChanges may keep an earlier or partial count.
    ''' </summary>
    Public Function TidyShiftPlan(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            If LoadShiftPlan(typConnection) = False Then Exit Try
            ' An empty plan resets the counter to zero and returns.
            If _gltypShiftPlan.Count = 0 Then
                'Nothing to do
                _lNumTimeChanges = 0
                Return True
            End If
            ' The shift start is taken from the first loaded row's typBCPlan.ShiftStartDate, not
            ' from the ShiftStartDate property.
            Dim dtCurrentDateTime As Date = _gltypShiftPlan(0).typBCPlan.ShiftStartDate
            Dim lNumTimesChanges As Long = 0
            ' Each row starts when the previous one ends. For example, with a start of 06:00 and
            ' durations of 2 and 1.5 hours, rows get 06:00, 08:00 and 09:30. A row stored at 08:30
            ' adds 1 to the count.
            For lPlanCount As Long = 0 To _gltypShiftPlan.Count - 1
                If _gltypShiftPlan(lPlanCount).typBCPlan.BatchDateTime <> dtCurrentDateTime Then
                    lNumTimesChanges += 1
                End If
                _gltypShiftPlan(lPlanCount).typBCPlan.BatchDateTime = dtCurrentDateTime
                dtCurrentDateTime = dtCurrentDateTime.AddHours(_gltypShiftPlan(lPlanCount).typBCPlan.DurationHours)
            Next
            _lNumTimeChanges = lNumTimesChanges
            ' When anything changed, every row is written back, not only the changed ones; the
            ' loop stops at the first failed write, leaving earlier rows already saved.
            If lNumTimesChanges > 0 Then
                For lPlanCount As Long = 0 To _gltypShiftPlan.Count - 1
                    If clsBatchCardPlan.UpdateVALLATRO_BatchCardPlan(_gltypShiftPlan(lPlanCount).typBCPlan, typConnection) = False Then Return False
                Next
            Else
                ' When nothing changed, no rows are written and the method still reports success.
                clsCommonFunctions.DebugWriteline("Some reason did not tidy?")
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function
#End Region

#Region "   Private Functions"
    ''' <summary>
    ''' Returns True only when the start date has a value and both IDs are positive; an ID of zero
    ''' or less fails the check.
    ''' </summary>
    Private Function CheckIncomingParameters(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim blnReturn As Boolean = True
        Try
            blnReturn = _dtShiftStartDate.HasValue
            blnReturn = blnReturn And (_lWorkCentreID > 0)
            blnReturn = blnReturn And (_lShiftID > 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function
    ''' <summary>
    ''' Returns True even when no rows match, leaving the list empty; it returns False on invalid
    ''' selectors, a query error or an exception.
    ''' </summary>
    Private Function LoadShiftPlan(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim blnReturn = False
        Try
            If CheckIncomingParameters(typConnection) = False Then Exit Try
            Dim sSQL As String
            sSQL = " SELECT "
            sSQL &= "  BCP.[ID] "
            sSQL &= ", BCP.[BatchPlanHeaderID] "
            sSQL &= ", BCP.[WarehouseID] "
            sSQL &= ", BCP.[TopMostMasterBatchID] "
            sSQL &= ", BCP.[DependencyDepth] "
            sSQL &= ", BCP.[BatchCardID] "
            sSQL &= ", BCP.[WorkCentreID] "
            sSQL &= ", BCP.[ShiftID] "
            sSQL &= ", BCP.[BatchDateTime] "
            sSQL &= ", NEWSHIFTDATE.ShiftStartDateTime AS ShiftStartDate "
            sSQL &= ", BCP.[DurationHours] "
            sSQL &= ", BCP.[Quantity] "
            sSQL &= ", BCP.[UOMID] "
            sSQL &= ", BC.FormulaID "
            sSQL &= ", BC.StatusID "
            sSQL &= ", BC.FMWorkCentreID "
            sSQL &= ", BC.QtyCompleted "
            sSQL &= ", FORM.ProductID "
            sSQL &= ", SO.DeliveryDate "
            sSQL &= " FROM [VALLATRO_BatchCardPlan] BCP "
            sSQL &= " LEFT JOIN [VALLATRO_BatchCard] BC ON BC.ID = BCP.BatchCardID "
            sSQL &= " LEFT JOIN [VALLATRO_Formula] FORM ON FORM.ID = BC.FormulaID "
            sSQL &= " LEFT JOIN VALLATRO_MasterBatch MB ON MB.ID = BC.MasterBatchID "
            sSQL &= " LEFT JOIN SalesOrderLine SOL ON SOL.ID = MB.SalesOrderLineID "
            sSQL &= " LEFT JOIN SalesOrder SO ON SO.ID = SOL.SalesOrderID "
            ' The ShiftStartDate column is taken from GetCompletionShiftDetails for each row's
            ' stored shift start and shift, not from the plan table itself.
            sSQL &= " CROSS APPLY dbo.GetCompletionShiftDetails(BCP.[ShiftStartDate],BCP.[ShiftID]) NEWSHIFTDATE "
            Dim sWhere As String = " WHERE "
            ' Only the date part is compared on both sides, so any time of day in ShiftStartDate
            ' is ignored when selecting rows.
            sWhere &= " DATEADD(dd,0,DATEDIFF(DD,0,BCP.[ShiftStartDate])) = " & typConnection.dbcConnector.Date2SQL(_dtShiftStartDate.Value.Date)
            sWhere &= " AND BCP.[WorkCentreID] = " & _lWorkCentreID
            sWhere &= " AND BCP.[ShiftID] = " & _lShiftID
            ' This ordering fixes the sequence in which TidyShiftPlan lays the rows end to end.
            sWhere &= " ORDER BY BC.ProductID, BCP.BatchCardID "
            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL & sWhere)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case LANTAVIA.Enums.TrueFalseErrorType.Errored
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
                Case Else
                    ' Clearing first ensures that a repeated load does not append to rows from an
                    ' earlier call.
                    If _gltypShiftPlan IsNot Nothing Then _gltypShiftPlan.Clear()
                    For lPointer As Integer = 0 To dts.Tables(0).Rows.Count - 1
                        Dim typNewPlanDetail As New clsPlanMoveScheduledItems.clsBatchesToMove.clsFullPlanDetail
                        typNewPlanDetail.typBCPlan = clsBatchCardPlan.Populate_VALLATRO_BatchCardPlan(dts, typConnection, lPointer)
                        typNewPlanDetail.FormulaID = dts.Tables(0).Rows(lPointer)("FormulaID")
                        typNewPlanDetail.ProductID = dts.Tables(0).Rows(lPointer)("ProductID")
                        ' DeliveryDate can be null through the chain of LEFT JOINs, for example
                        ' when a batch card has no master batch or sales order line, so it is only
                        ' set when present.
                        If Not IsDBNull(dts.Tables(0).Rows(lPointer)("DeliveryDate")) Then typNewPlanDetail.SalesOrderDeliveryDate = dts.Tables(0).Rows(lPointer)("DeliveryDate")
                        _gltypShiftPlan.Add(typNewPlanDetail)
                    Next
                    blnReturn = True
                    Exit Try
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function
#End Region

End Class
