Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Cycle count categories ([WMS_CycleCountCategory]): how often (MinCounts per cycle) the products
''' of a category are counted.
''' </summary>
Public Class clsCycleCountCategory

    ''' <summary>The category with this ID (a blank category, no counts, when there is none).</summary>
    Public Shared Function GetWMS_CycleCountCategory(ByVal lCategoryID As Long, ByVal typConnection As IConnectionVars) As cls_WMS_CycleCountCategory
        Dim typCategory As New cls_WMS_CycleCountCategory
        Try
            Dim dtsCategory As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [MinCounts] FROM [WMS_CycleCountCategory] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lCategoryID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCategory)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    typCategory.MinCounts = CInt(dtsCategory.Tables(0).Rows(0).Item("MinCounts"))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCategory
    End Function

End Class
