' Maps cost display method enum values to rows of the COST_DISPLAY_METHOD parameter table and
' back. Both lookups share one DataView that is loaded on first use; each call overwrites its
' RowFilter and reads the first matching row.
Imports System.Reflection
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Public Class clsCostDisplayMethodVar
    ''' <summary>
    ''' Stays Nothing if loading throws, because the error is caught, so the next lookup tries the
    ''' load again.
    ''' </summary>
    Private Shared _dtvView As DataView


    Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("COST_DISPLAY_METHOD", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function GetValue(ByVal eType As EnumCostDiplayMethod, ByVal typConnection As IConnectionVars, Optional ByVal eField As ReturnTypes = ReturnTypes.Description) As String
        Dim strResult As String = ""
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return ""
            ' Val gives the enum's numeric value, so a member equal to 2 filters on "NumField1 =
            ' 2".
            _dtvView.RowFilter = "NumField1 = " & Val(eType)
            If _dtvView.Count > 0 Then
                ' The enum member name is the column name, e.g. ReturnTypes.Description reads column
                ' "Description".
                strResult = _dtvView(0).Item(eField.ToString())
            End If
        Catch exc As Exception
            ' After a reported error the result stays the empty string.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try
        Return strResult
    End Function

    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As IConnectionVars) As EnumCostDiplayMethod
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            ' Exiting here, or finding no row with this ID, returns the enum's default of zero.
            If _dtvView Is Nothing Then Exit Function
            _dtvView.RowFilter = "ID = " & lStatusID
            If _dtvView.Count > 0 Then
                Return _dtvView(0).Item("NumField1")
            End If
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
