' Looks up trip plan break types from the TRIP_PLAN_BREAK_TYPE parameter list, mapping between
' eTripPlanBreakType values, stored in NumField1, and the rows' IDs or other columns. The list is
' loaded into a shared DataView on first use and reused by both lookups. Each lookup replaces the
' view's RowFilter before reading, so the filter left from an earlier call never affects the next.
Option Strict On
Option Explicit On
Imports DBConnector
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsTripPlanBreakTypeVar
    ''' <summary>
    ''' Shared by all callers; stays Nothing when loading fails, so the next lookup tries to load
    ''' again.
    ''' </summary>
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(typConnection As IConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView(
                "TRIP_PLAN_BREAK_TYPE", True, False)
        Catch M_Exception As Exception
            typConnection.chlHandler.Err_Handler(
            System.Reflection.MethodInfo.GetCurrentMethod().Name, M_Exception, MsgBoxStyle.Critical
            )
        End Try
    End Sub

    ''' <summary>
    ''' eField.ToString names the column read, so ReturnTypes.ID reads "ID". It returns "" when the
    ''' list cannot be loaded, no row matches, or reading the value fails.
    ''' </summary>
    Public Shared Function GetValue(eBreakType As eTripPlanBreakType, typConnection As IConnectionVars, Optional eField As ReturnTypes = ReturnTypes.ID) As String
        Dim strValue As String = ""
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return ""
            _dtvView.RowFilter = "NumField1 = " & CStr(CInt(eBreakType))
            If _dtvView.Count > 0 Then
                strValue = CStr(_dtvView(0)(eField.ToString))
            End If
        Catch M_Exception As Exception
            typConnection.chlHandler.Err_Handler(
            System.Reflection.MethodInfo.GetCurrentMethod().Name, M_Exception, MsgBoxStyle.Critical
            )
        End Try
        Return strValue
    End Function

    ''' <summary>
    ''' When no row has lBreakTypeID, eValue keeps its default of zero. Authorized_Break is returned
    ''' only when the list cannot be loaded.
    ''' </summary>
    Public Shared Function GetEnumValue(lBreakTypeID As Long, typConnection As IConnectionVars) As eTripPlanBreakType
        Dim eValue As eTripPlanBreakType
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return eTripPlanBreakType.Authorized_Break
            _dtvView.RowFilter = "ID = " & CStr(lBreakTypeID)
            If _dtvView.Count > 0 Then
                eValue = CType(CInt(_dtvView(0).Item("NumField1")), eTripPlanBreakType)
            End If
        Catch M_Exception As Exception
            typConnection.chlHandler.Err_Handler(
            System.Reflection.MethodInfo.GetCurrentMethod().Name, M_Exception, MsgBoxStyle.Critical
            )
        End Try
        Return eValue
    End Function

End Class
