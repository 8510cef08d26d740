''' <summary>
''' The SALES_ORDER_FINANCIAL_STATUS parameter rows, loaded once and shared, the same way
''' clsSalesOrderPhysicalStatusVariables holds the physical statuses. NumField1 holds the
''' eSalesOrdFinancialStatus value.
''' </summary>
Public Class clsSalesOrderFinancialStatusVariables

    Private Shared _dtvData As DataView = Nothing

    Sub New(ByVal typConnection As IConnectionVars)
        Try
            LoadData(typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)
        Try
            _dtvData = typConnection.prmParameters.GetParamDataView("SALES_ORDER_FINANCIAL_STATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The ID of the status row whose NumField1 holds eStatus, 0 if there is none.
    ''' </summary>
    Public Shared Function GetStatusID(ByVal eStatus As eSalesOrdFinancialStatus, ByVal typConnection As IConnectionVars) As Long
        GetStatusID = 0
        Try
            If _dtvData Is Nothing Then LoadData(typConnection)
            _dtvData.RowFilter = "NumField1 = " & CInt(eStatus)
            If _dtvData.Count > 0 Then
                GetStatusID = CLng(Val(_dtvData(0)("ID").ToString))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
