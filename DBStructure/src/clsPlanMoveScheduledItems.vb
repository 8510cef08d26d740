''' <summary>
''' Moving scheduled batch cards to another work centre, shift and date.
''' </summary>
Public Class clsPlanMoveScheduledItems

    ''' <summary>
    ''' The batch cards that one move takes along (clsBatchPlanning collects them shift by shift).
    ''' </summary>
    Public Class clsBatchesToMove

        Private ReadOnly _eContents As eBatchSchedulingContents
        Private ReadOnly _lstPlanIDs As New List(Of Long)
        Private ReadOnly _lstBatchCardIDs As New List(Of Long)

        ''' <summary>Where the batches go: the first shift start, work centre and shift.</summary>
        Public ToDate As Date
        Public ToWorkCentreID As Long
        Public ToShiftID As Long
        Public ScheduleType As eBatchSchedulingType
        Public ScheduleFlags As eBatchSchedulingFlags

        Public Sub New(ByVal eContents As eBatchSchedulingContents, ByVal typConnection As IConnectionVars)
            _eContents = eContents
        End Sub

        ''' <summary>
        ''' Takes the batch card of a schedule row (BatchCardID; ID is its plan) along, once for each
        ''' card. bRemovePlan lets the move drop that plan before the card is planned again.
        ''' </summary>
        Public Sub AddRowToBatchDetails(ByVal rowSchedule As DataRowView, ByVal bRemovePlan As Boolean, ByVal typConnection As IConnectionVars)
            Try
                Dim lBatchCardID As Long = CLng(rowSchedule("BatchCardID"))
                If Not _lstBatchCardIDs.Contains(lBatchCardID) Then _lstBatchCardIDs.Add(lBatchCardID)
                If bRemovePlan AndAlso CLng(rowSchedule("ID")) > 0 Then _lstPlanIDs.Add(CLng(rowSchedule("ID")))
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Plans the batch cards taken along again, in the order they were taken, from ToDate in
        ''' the shift ToShiftID of ToWorkCentreID. bRemovePlans drops their plans taken along first.
        ''' False at the first card that cannot be planned.
        ''' </summary>
        Public Function MoveAllBatches(ByVal typConnection As IConnectionVars, ByVal bRemovePlans As Boolean) As Boolean
            Try
                If bRemovePlans AndAlso _lstPlanIDs.Count > 0 Then
                    Dim htParameters As New Hashtable
                    For i As Integer = 0 To _lstPlanIDs.Count - 1
                        htParameters.Add("@ID" & i, _lstPlanIDs(i))
                    Next
                    Dim sSQL As String = clsBatchCardPlan.GetSQL_Delete_VALLATRO_BatchCardPlan(" [ID] IN (" & String.Join(", ", htParameters.Keys.Cast(Of String)) & ") ", typConnection)
                    If Not typConnection.dbcConnector.ExecTransaction(sSQL, htParameters) Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    End If
                    _lstPlanIDs.Clear()
                End If
                For Each lBatchCardID As Long In _lstBatchCardIDs
                    Dim typPlanning As New clsBatchPlanning(_eContents, ScheduleType, typConnection)
                    typPlanning.ScheduleFlags = ScheduleFlags
                    typPlanning.BatchCardID = lBatchCardID
                    typPlanning.ToWorkCentreID = ToWorkCentreID
                    typPlanning.ToShiftID = ToShiftID
                    typPlanning.DatePossibleStart = ToDate
                    If Not typPlanning.FindBatchSchedule(typConnection) Then Return False
                Next
                Return True
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' One batch card to move, with what decides whether it may still be scheduled.
        ''' </summary>
        Public Class clsMoveItem
            Public StatusID As Long
            Public QtyCompleted As Decimal
        End Class

        ''' <summary>
        ''' One planned batch of a shift with the formula, product and sales order delivery date it
        ''' belongs to (clsShiftPlanning).
        ''' </summary>
        Public Class clsFullPlanDetail
            Public typBCPlan As cls_VALLATRO_BatchCardPlan
            Public FormulaID As Long
            Public ProductID As Long
            Public SalesOrderDeliveryDate As Date
        End Class

    End Class

End Class
