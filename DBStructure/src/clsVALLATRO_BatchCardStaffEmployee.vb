Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The staff who worked a shift at a work centre and when they started and finished
''' ([VALLATRO_BatchCardStaffEmployee]: WorkCentreID, ShiftID, ShiftStartDate, EmployeeID,
''' StartDateTime, EndDateTime); the time cards are built from it.
''' </summary>
Public Class clsVALLATRO_BatchCardStaffEmployee

    ''' <summary>
    ''' The staff of the run of a shift that starts on dtShiftStart's day at a work centre.
    ''' </summary>
    Public Shared Function GetVALLATRO_BatchCardStaffEmployees(ByVal dtShiftStart As Date, ByVal lWorkCentreID As Long, ByVal lShiftID As Long, ByVal typConnection As IConnectionVars) As List(Of cls_VALLATRO_BatchCardStaffEmployee)
        Dim lstStaff As New List(Of cls_VALLATRO_BatchCardStaffEmployee)
        Try
            Dim sSQL As String = " SELECT [EmployeeID], [StartDateTime], [EndDateTime] FROM [VALLATRO_BatchCardStaffEmployee] "
            sSQL &= " WHERE [WorkCentreID] = @WorkCentreID AND [ShiftID] = @ShiftID"
            sSQL &= " AND DATEDIFF(d, [ShiftStartDate], @ShiftStart) = 0 ORDER BY [EmployeeID], [StartDateTime] "
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@WorkCentreID", lWorkCentreID}, {"@ShiftID", lShiftID}, {"@ShiftStart", If(dtShiftStart.Year > 1900, CObj(dtShiftStart), DBNull.Value)}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typStaff As New cls_VALLATRO_BatchCardStaffEmployee
                        typStaff.EmployeeID = CLng(Val(dtrRow("EmployeeID").ToString))
                        If Not IsDBNull(dtrRow("StartDateTime")) Then typStaff.StartDateTime = CDate(dtrRow("StartDateTime"))
                        If Not IsDBNull(dtrRow("EndDateTime")) Then typStaff.EndDateTime = CDate(dtrRow("EndDateTime"))
                        lstStaff.Add(typStaff)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstStaff
    End Function

End Class
