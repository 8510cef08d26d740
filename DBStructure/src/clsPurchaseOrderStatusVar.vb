Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

''' <summary>
''' The purchase order statuses (parameter PURCHASE_ORDER_STATUS; NumField1, or for some callers Code, holds the ePurchaseOrderStatus value), as
''' clsStockOrderStatusVar does for stock orders. One shared view serves every caller, so each
''' lookup sets its own RowFilter.
''' </summary>
Public Class clsPurchaseOrderStatusVar

    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("PURCHASE_ORDER_STATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The ID of the status that holds eStatus: in its Code when eField is Code, else in its
    ''' NumField1. "" when there is none.
    ''' </summary>
    Public Shared Function GetValue(ByVal eStatus As ePurchaseOrderStatus, ByVal typConnection As IConnectionVars, Optional ByVal eField As ReturnTypes = ReturnTypes.ID) As String
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return ""
            If eField = ReturnTypes.Code Then
                _dtvView.RowFilter = "Code = '" & CInt(eStatus) & "'"
            Else
                _dtvView.RowFilter = "NumField1 = " & CInt(eStatus)
            End If
            If _dtvView.Count > 0 Then Return _dtvView.Item(0)("ID").ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return ""
    End Function

End Class
