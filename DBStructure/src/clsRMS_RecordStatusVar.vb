Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

''' <summary>
''' The record management current statuses (parameter RMS_CURRENTSTATUS; NumField1 holds the eRMS_RecordCurStatus value), as
''' clsStockOrderStatusVar does for stock orders. One shared view serves every caller, so each
''' lookup sets its own RowFilter.
''' </summary>
Public Class clsRMS_RecordStatusVar

    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("RMS_CURRENTSTATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>The ID of the status whose NumField1 holds eStatus; 0 when there is none.</summary>
    Public Shared Function GetCurStatusID(ByVal eStatus As eRMS_RecordCurStatus, ByVal typConnection As IConnectionVars) As Long
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return 0
            _dtvView.RowFilter = "NumField1 = " & CInt(eStatus)
            If _dtvView.Count > 0 Then Return CLng(_dtvView.Item(0)("ID"))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

End Class
