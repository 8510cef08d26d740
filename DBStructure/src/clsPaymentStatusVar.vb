Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

''' <summary>
''' The PAYMENT_STATUS parameters; NumField1 of each holds its ePaymentStatus.
''' </summary>
Public Class clsPaymentStatusVar

    Private ReadOnly _dtvView As DataView
    Private ReadOnly _typConnection As IConnectionVars

    Public Sub New(ByVal typConnection As IConnectionVars)
        _typConnection = typConnection
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView(clsParamName.PaymentStatus, True, False)
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The PAYMENT_STATUS parameter ID of a status (0 when none).
    ''' </summary>
    Public Function GetValue(ByVal eStatus As ePaymentStatus) As Long
        If _dtvView Is Nothing Then Return 0
        _dtvView.RowFilter = "NumField1 = " & CInt(eStatus)
        If _dtvView.Count > 0 Then Return CLng(_dtvView(0).Item("ID"))
        Return 0
    End Function

End Class
