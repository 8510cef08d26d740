' Looks up prompt payment status settings from the PROMPT_PAYMENT_STATUS parameter list, which is
' loaded lazily into a shared DataView. GetValue finds the row whose NumField1 equals the enum
' value and returns a chosen field as text. GetEnumValue finds a row by ID and maps its NumField1
' back to the enum.
Imports CommonLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsPromptPaymentStatusVar
    Private Shared _dtvView As DataView
    Private Shared Sub LoadData(typConnection As IConnectionVars)
        Try

            _dtvView = typConnection.prmParameters.GetParamDataView("PROMPT_PAYMENT_STATUS", True, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Shared Function GetValue(eStatus As ePromptPaymentStatus, typConnection As IConnectionVars, Optional eField As ReturnTypes = ReturnTypes.NumField1) As String
        Dim sVal As String = ""
        Try
            ' A failed load leaves the view Nothing, so the next call tries again.
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then
                Return ""
            End If

            ' Each call overwrites the shared view's RowFilter and reads only the first matching
            ' row.
            _dtvView.RowFilter = "NumField1 = " & CInt(eStatus)

            If _dtvView.Count > 0 Then
                sVal = CStr(_dtvView(0)(eField.ToString()))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sVal

    End Function
    Public Shared Function GetEnumValue(lStatusID As Long, typConnection As IConnectionVars) As ePromptPaymentStatus
        Dim ePaymnetStatus As ePromptPaymentStatus
        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then
                Return CType(0, ePromptPaymentStatus)
            End If

            _dtvView.RowFilter = "ID = " & lStatusID

            ' With no row for the ID, the enum's zero value is returned.
            If _dtvView.Count > 0 Then
                ePaymnetStatus = CType(CInt(_dtvView(0)("NumField1")), ePromptPaymentStatus)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return ePaymnetStatus
    End Function
End Class
