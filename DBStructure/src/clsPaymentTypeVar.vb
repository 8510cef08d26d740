Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

''' <summary>
''' The PAYMENT_TYPE parameters; NumField1 of each holds its ePaymentType.
''' </summary>
Public Class clsPaymentTypeVar

    ''' <summary>
    ''' Loaded once and shared for the life of the process.
    ''' </summary>
    Private Shared _dtvView As DataView

    Private Shared Function View(ByVal typConnection As IConnectionVars) As DataView
        Try
            If _dtvView Is Nothing Then _dtvView = typConnection.prmParameters.GetParamDataView(clsParamName.PaymentType, True, False)
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try
        Return _dtvView
    End Function

    ''' <summary>
    ''' The payment type of a PAYMENT_TYPE parameter ID (Unspecified when none matches).
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal lPaymentTypeID As Long, ByVal typConnection As IConnectionVars) As ePaymentType
        Dim dtvView As DataView = View(typConnection)
        If dtvView Is Nothing Then Return ePaymentType.Unspecified
        SyncLock dtvView
            dtvView.RowFilter = "ID = " & lPaymentTypeID
            If dtvView.Count > 0 Then Return CType(CInt(Val(dtvView(0).Item("NumField1").ToString)), ePaymentType)
        End SyncLock
        Return ePaymentType.Unspecified
    End Function

    ''' <summary>
    ''' The PAYMENT_TYPE parameter ID of a payment type (0 when none).
    ''' </summary>
    Friend Shared Function GetID(ByVal ePayment As ePaymentType, ByVal typConnection As IConnectionVars) As Long
        Dim dtvView As DataView = View(typConnection)
        If dtvView Is Nothing Then Return 0
        SyncLock dtvView
            dtvView.RowFilter = "NumField1 = " & CInt(ePayment)
            If dtvView.Count > 0 Then Return CLng(dtvView(0).Item("ID"))
        End SyncLock
        Return 0
    End Function

End Class
