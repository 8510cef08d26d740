' Translates between eRoutingOperationType values and rows of the ROUTING_OPERATION_TYPE parameter
' list, reading either a chosen column or the row's ID. Both lookups share one DataView that is
' loaded on first use and then kept, and each call re-filters it before reading.
Imports LANTAVIA.Interfaces

Public Class clsRoutingOperationTypeVar
    ''' <summary>
    ''' Shared cache whose RowFilter stays as the last lookup left it, so every read must set the
    ''' filter first.
    ''' </summary>
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(typConnection As IConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("ROUTING_OPERATION_TYPE", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function GetValue(eStatus As eRoutingOperationType, typConnection As IConnectionVars, Optional eField As LANTAVIA.Enums.ReturnTypes = LANTAVIA.Enums.ReturnTypes.Code) As String
        Dim sResult As String = ""

        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then
                Return ""
            End If

            ' The enum's numeric value is matched against NumField1, and the column read is named
            ' by eField, e.g. ReturnTypes.Code reads column "Code".
            _dtvView.RowFilter = "NumField1 = " & eStatus
            If _dtvView.Count > 0 Then
                sResult = _dtvView(0)(eField.ToString)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult
    End Function

    Public Shared Function GetEnumValue(lStatusID As Long, typConnection As IConnectionVars) As eRoutingOperationType
        Dim eResult As eRoutingOperationType

        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then
                Return eRoutingOperationType.eUnknown
            End If

            _dtvView.RowFilter = "ID = " & lStatusID
            If _dtvView.Count > 0 Then
                ' With no matching ID, eResult keeps the enum's zero value rather than eUnknown.
                eResult = _dtvView(0)("NumField1")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return eResult
    End Function
End Class
