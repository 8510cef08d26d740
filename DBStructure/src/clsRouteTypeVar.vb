' Caches the ROUTE_CODE_LINE_TYPE parameter rows in one shared DataView, loaded on first use, and
' looks route line types up in it, by type number in GetValue and by parameter row ID in
' GetEnumValue.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsRouteTypeVar
    ''' <summary>
    ''' Loaded once from whichever connection calls first, and each lookup replaces this view's
    ''' RowFilter.
    ''' </summary>
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("ROUTE_CODE_LINE_TYPE", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Public Shared Function GetValue(ByVal eRouteType As RouteTypeEnum, ByVal typConnection As IConnectionVars, Optional eField As ReturnTypes = ReturnTypes.Description) As String
        Dim sResult As String = ""
        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If
            ' If loading failed the view stays Nothing, "" is returned, and the next call tries to
            ' load again.
            If _dtvView Is Nothing Then
                Return ""
            End If
            _dtvView.RowFilter = "NumField1 = " & eRouteType
            If _dtvView.Count > 0 Then
                ' eField's member name is used as the column name, so the default reads the
                ' Description column.
                sResult = _dtvView.Item(0).Item(eField.ToString())
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sResult
    End Function

    Public Overloads Shared Function GetEnumValue(ByVal lRouteTypeID As Long, ByVal typConnection As IConnectionVars) As eFatigueReason
        Dim eResult As eFatigueReason
        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvView Is Nothing Then
                ' This leaves eResult at its default value, as does a missing row.
                Exit Function
            End If
            _dtvView.RowFilter = "ID = " & lRouteTypeID
            If _dtvView.Count > 0 Then
                eResult = _dtvView.Item(0).Item("NumField1")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return eResult
    End Function

End Class
