' Translates interval enum values into fields of INTERVAL parameter table rows, and row IDs back
' into enum values. A shared DataView is loaded on the first call of either function and kept for
' later calls. Each lookup replaces the RowFilter that the previous one left set.
Imports System.Reflection
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

Public Class clsIntervalVar
    Private Shared _dtvView As DataView
    Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("INTERVAL", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function GetValue(ByVal eType As EnumIntervalType, ByVal typConnection As IConnectionVars, Optional ByVal eField As ReturnTypes = ReturnTypes.Description) As String
        Dim strResult As String = ""
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return ""
            ' Concatenating the enum writes its numeric value, so a member worth 3 filters on
            ' "NumField1 = 3".
            _dtvView.RowFilter = "NumField1 = " & eType
            If _dtvView.Count > 0 Then
                ' eField names the column to read; with the default it returns the Description
                ' column of the first match.
                strResult = _dtvView(0).Item(eField.ToString())
            End If
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try
        Return strResult
    End Function

    Public Shared Function GetEnumValue(ByVal lIntervalID As Long, ByVal typConnection As IConnectionVars) As EnumIntervalType
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Exit Function
            _dtvView.RowFilter = "ID = " & lIntervalID
            If _dtvView.Count > 0 Then
                Return _dtvView(0).Item("NumField1")
            End If
        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
