' Looks up one field of a vehicle-status parameter row by its status code. The parameter view is
' loaded once into a shared cache and then filtered on each call.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Public Class clsVehicleStatusVar

    ''' <summary>
    ''' Shared cache filled by LoadData. It stays Nothing if loading fails, so the next GetValue
    ''' call tries again.
    ''' </summary>
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("VEHICLE_STATUS", False, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function GetValue(ByVal eStatus As eFleetStatus, ByVal typConnection As IConnectionVars, Optional ByVal eField As ReturnTypes = ReturnTypes.Description) As String
        Dim sStatusName As String = ""
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return ""
            ' Concatenating the enum gives its numeric value, so status 3 filters to "NumField1 =
            ' 3". The filter stays set on the shared view after the call.
            _dtvView.RowFilter = "NumField1 = " & eStatus

            If _dtvView.Count > 0 Then
                ' The column is chosen by the enum member's name, for example Description. If no
                ' row matches, an empty string is returned.
                sStatusName = _dtvView(0)(eField.ToString())
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sStatusName
    End Function

End Class
