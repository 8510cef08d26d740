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
        Dim typFloorPlan As New cls_MFG_FloorPlan
        Try
            Dim dtsFloorPlan As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [MFG_FloorPlan] WHERE [ID] = " & lFloorPlanID)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFloorPlan)
                Case TrueFalseErrorType.False
                    With dtsFloorPlan.Tables(0).Rows(0)
                        typFloorPlan.ID = CLng(.Item("ID"))
                        typFloorPlan.Code = .Item("Code").ToString
                        typFloorPlan.Description = .Item("Description").ToString
                        typFloorPlan.SecondDescription = .Item("SecondDescription").ToString
                        typFloorPlan.Notes = .Item("Notes").ToString
                        typFloorPlan.Active = CInt(.Item("Active"))
                        typFloorPlan.CreatedBy = CLng(.Item("CreatedBy"))
                        typFloorPlan.CreatedDate = CDate(.Item("CreatedDate"))
                        typFloorPlan.LastUpdatedBy = CLng(.Item("LastUpdatedBy"))
                        typFloorPlan.LastUpdatedDate = CDate(.Item("LastUpdatedDate"))
                    End With
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFloorPlan
    End Function

End Class
