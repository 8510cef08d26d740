' Reads one [MFG_FloorPlan] row by a bound ID into a cls_MFG_FloorPlan, checking numeric and date
' columns for NULL and reading text columns with ToString. Any error is reported through the
' connection's handler.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Floor plans of manufactured units ([MFG_FloorPlan]).
''' </summary>
Public Class clsMFGFloorPlan

    ''' <summary>
    ''' The floor plan with this ID; a new floor plan (ID 0) when none.
    ''' </summary>
    Public Shared Function GetMFG_FloorPlan(ByVal lFloorPlanID As Long, ByVal typConnection As IConnectionVars) As cls_MFG_FloorPlan
        ' Created first so that no row, a reported Error or an exception all return an object with
        ' ID 0.
        Dim typFloorPlan As New cls_MFG_FloorPlan
        Try
            Dim dtsFloorPlan As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [MFG_FloorPlan] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lFloorPlanID}})
            ' A True result (no rows) matches no case and leaves the new floor plan unchanged.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFloorPlan)
                Case TrueFalseErrorType.False
                    Dim dtrRow As DataRow = dtsFloorPlan.Tables(0).Rows(0)
                    If Not IsDBNull(dtrRow("ID")) Then typFloorPlan.ID = CLng(dtrRow("ID"))
                    ' ToString turns a DBNull text column into an empty string rather than
                    ' throwing.
                    typFloorPlan.Code = dtrRow("Code").ToString
                    typFloorPlan.Description = dtrRow("Description").ToString
                    typFloorPlan.SecondDescription = dtrRow("SecondDescription").ToString
                    typFloorPlan.Notes = dtrRow("Notes").ToString
                    If Not IsDBNull(dtrRow("Active")) Then typFloorPlan.Active = CInt(dtrRow("Active"))
                    If Not IsDBNull(dtrRow("CreatedBy")) Then typFloorPlan.CreatedBy = CLng(dtrRow("CreatedBy"))
                    If Not IsDBNull(dtrRow("CreatedDate")) Then typFloorPlan.CreatedDate = CDate(dtrRow("CreatedDate"))
                    If Not IsDBNull(dtrRow("LastUpdatedBy")) Then typFloorPlan.LastUpdatedBy = CLng(dtrRow("LastUpdatedBy"))
                    If Not IsDBNull(dtrRow("LastUpdatedDate")) Then typFloorPlan.LastUpdatedDate = CDate(dtrRow("LastUpdatedDate"))
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFloorPlan
    End Function

End Class
