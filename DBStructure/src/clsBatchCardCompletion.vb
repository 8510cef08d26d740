Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Completions of batch cards ([VALLATRO_BatchCardCompletion]): the quantities made, by work centre
''' and shift.
''' </summary>
Public Class clsBatchCardCompletion

    ''' <summary>
    ''' The completions of one batch card summed per shift worked (dbo.GetCompletionShiftDetails gives
    ''' the start of the shift a completion falls in), in shift order: ShiftID, WorkCentreID,
    ''' ActualQty and CompletedQty (both in the product's unit), MinShiftStartDate, MaxShiftStartDate.
    ''' bExcludeReversed leaves out reversed completions and the entries that reverse them;
    ''' bIncludeNonPositive keeps completions of zero or negative quantity.
    ''' </summary>
    Public Shared Function GetBatchCardCompletionsByShift(ByVal lBatchCardID As Long, ByVal bExcludeReversed As Boolean, ByVal bIncludeNonPositive As Boolean, ByVal typConnection As IConnectionVars) As DataSet
        Dim dtsCompletions As New DataSet
        Try
            Dim sSQL As String = " SELECT [ShiftID], [WorkCentreID] "
            sSQL &= ", SUM([ActualQty]) AS [ActualQty], SUM([ActualQty]) AS [CompletedQty] "
            sSQL &= ", MIN([ShiftStartDateTime]) AS [MinShiftStartDate], MAX([ShiftStartDateTime]) AS [MaxShiftStartDate] "
            sSQL &= " FROM ( SELECT COMP.[ShiftID], COMP.[WorkCentreID], SHIFTDATE.[ShiftStartDateTime] "
            sSQL &= "        , dbo.ConvertToProductUOM(COMP.ProductID, COMP.UOMID, COMP.ActualQty) AS [ActualQty] "
            sSQL &= "        FROM [VALLATRO_BatchCardCompletion] COMP "
            sSQL &= "        CROSS APPLY [dbo].[GetCompletionShiftDetails](COMP.CompletionDate, COMP.ShiftID) AS SHIFTDATE "
            sSQL &= "        WHERE COMP.[BatchCardID] = @BatchCardID "
            If bExcludeReversed Then sSQL &= " AND COMP.[IsReversed] = 0 AND COMP.[ReverseCompletionID] = 0 "
            If Not bIncludeNonPositive Then sSQL &= " AND COMP.[ActualQty] > 0 "
            sSQL &= " ) AS CompLines "
            sSQL &= " GROUP BY [ShiftID], [WorkCentreID], [ShiftStartDateTime] "
            sSQL &= " ORDER BY MIN([ShiftStartDateTime]) "
            dtsCompletions = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@BatchCardID", lBatchCardID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsCompletions) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsCompletions
    End Function

End Class
