' Keeps the TRIP_PLAN_STATUS parameter list in one shared DataView, loaded on the first lookup. It
' translates between eTripPlanStatus values, held in NumField1, and row IDs or other fields. Both
' lookups set RowFilter on that one view, so each call replaces the filter left by the previous
' call.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

Public Class clsTripPlanStatusVar

    ''' <summary>
    ''' Shared by every caller. It stays Nothing if loading fails, so the next lookup tries to load
    ''' it again.
    ''' </summary>
    Private Shared _dtvView As DataView

#Region "Data Loading"

    Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)

        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("TRIP_PLAN_STATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Description Functions"

    ''' <summary>
    ''' Filters on NumField1 and returns the column named by eField.ToString, which is Description
    ''' by default. For example, an enum value of 2 gives the filter "NumField1 = 2". It returns ""
    ''' when nothing matches or the data cannot be loaded.
    ''' </summary>
    Public Shared Function GetValue(ByVal eStatus As eTripPlanStatus, ByVal typConnection As IConnectionVars, Optional ByVal eField As ReturnTypes = LANTAVIA.Enums.ReturnTypes.Description) As String
        Dim strResult As String = ""
        Try
            If _dtvView Is Nothing = True Then
                LoadData(typConnection)
            End If
            If _dtvView Is Nothing Then Return ""
            _dtvView.RowFilter = "NumField1 = " & eStatus

            If _dtvView.Count > 0 Then
                strResult = _dtvView(0)(eField.ToString)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        GetValue = strResult
    End Function

    ''' <summary>
    ''' Filters on the row ID and returns that row's NumField1 as the enum value. It falls back to 1
    ''' when nothing matches or the data cannot be loaded.
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As IConnectionVars) As eTripPlanStatus
        Dim eStatus As eTripPlanStatus = 1
        Try
            If _dtvView Is Nothing = True Then
                LoadData(typConnection)
            End If
            If _dtvView Is Nothing Then Return 1
            _dtvView.RowFilter = "ID = " & lStatusID

            If _dtvView.Count > 0 Then
                eStatus = CInt(_dtvView(0)("NumField1"))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        GetEnumValue = eStatus
    End Function

#End Region

End Class
