' Maps container tracking statuses between enum values and rows of a parameter table, caching that
' table in one shared DataView that either lookup loads on first use. Both lookups set the view's
' RowFilter before reading, so each call replaces the previous filter. Errors go to the
' connection's handler, and the caller gets an empty string or UNKNOWN.
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports System.Exception
Imports System.Reflection.MethodBase


Public Class clsTMSContainerStatusVar

    Private Shared _dtvView As DataView
    Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("CONTAINER_TRACKING_STATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function GetValue(ByVal eStatus As eTMSContainerStatus, ByVal typConnection As IConnectionVars, Optional ByVal eField As ReturnTypes = ReturnTypes.Code) As String
        Dim strValue As String = ""
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            ' If loading failed, the view stays Nothing, so the next call tries to load it again.
            If _dtvView Is Nothing Then Return ""
            ' The enum's integer value is matched against NumField1; a status of 3 gives the
            ' filter "NumField1 = 3".
            _dtvView.RowFilter = "NumField1 = " & CInt(eStatus)
            If _dtvView.Count > 0 Then
                ' The eField name picks the column, so Code reads the column named Code.
                strValue = _dtvView.Item(0).Item(eField.ToString())
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strValue
    End Function

    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As IConnectionVars) As eTMSContainerStatus
        Dim eStatus As eTMSContainerStatus = eTMSContainerStatus.UNKNOWN
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return eTMSContainerStatus.UNKNOWN
            ' When no row has this ID, the result stays UNKNOWN.
            _dtvView.RowFilter = "ID = " & lStatusID
            If _dtvView.Count > 0 Then
                eStatus = CType(_dtvView.Item(0).Item("NumField1"), eTMSContainerStatus)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eStatus
    End Function

End Class
