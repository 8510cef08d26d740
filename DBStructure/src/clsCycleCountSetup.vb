' Loads the single cycle count set-up row and the counting days for each warehouse and principal
' into one object. The days are read even when no set-up row exists, and only an error on the
' set-up query stops before them. The method always returns an object, blank when nothing loads.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The cycle count set-up ([WMS_CycleCountSetup], one row) with its counting days per warehouse and
''' principal ([WMS_CycleCountDays], clsCycleCountDays).
''' </summary>
Public Class clsCycleCountSetup

    ''' <summary>The set-up with its counting days; a blank set-up when none is stored.</summary>
    Public Shared Function GetWMS_CycleCountSetup(ByVal typConnection As IConnectionVars) As cls_WMS_CycleCountSetup
        ' The days list is created up front, so callers can iterate it even when nothing loads.
        Dim typSetup As New cls_WMS_CycleCountSetup With {.CycleCountDays = New List(Of cls_WMS_CycleCountDays)}
        Try
            ' Only the first row is read.
            Dim dtsSetup As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT TOP 1 [UngradedOnlyFlag] FROM [WMS_CycleCountSetup] ")
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSetup)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' An error here returns before the days are read. An empty set-up table still
                    ' goes on to load the days.
                    Return typSetup
                Case TrueFalseErrorType.False
                    typSetup.UngradedOnlyFlag = CType(dtsSetup.Tables(0).Rows(0).Item("UngradedOnlyFlag"), YesNoType)
            End Select
            ' clsCycleCountDays builds the query, and each row is mapped by its Populate method.
            Dim dtsDays As DataSet = typConnection.dbcConnector.GetDataSet(clsCycleCountDays.GetSQL_WMS_CycleCountDays(typConnection, " ORDER BY [WarehouseID], [PrincipalID] "))
            ' An error or an empty result leaves the days list empty, and no error is reported for
            ' this query.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDays) = TrueFalseErrorType.False Then
                For Each rowDays As DataRowView In New DataView(dtsDays.Tables(0))
                    typSetup.CycleCountDays.Add(clsCycleCountDays.Populate_WMS_CycleCountDays(rowDays, typConnection))
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSetup
    End Function

End Class
