' Caches the PUT_AWAY_STATUS parameter list in one shared DataView, loaded on first use, and
' translates between ePutawayStatus values, stored in the NumField1 column, and the row's ID or a
' named text column. Each lookup replaces the view's RowFilter before reading its first match, so
' a filter left by one call does not affect the next.
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary

Public Class clsPutAwayStatusVar

    ''' <summary>
    ''' Stays Nothing until a load succeeds, so a failed load is retried on the next call.
    ''' </summary>
    Private Shared _dtvView As DataView
    Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("PUT_AWAY_STATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function GetValue(ByVal eStatus As ePutawayStatus, ByVal typConnection As IConnectionVars, Optional ByVal eField As ReturnTypes = ReturnTypes.Description) As String
        Dim sValue As String = ""
        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvView Is Nothing Then
                Return ""
            End If
            ' Example: a status whose enum value is 2 filters on NumField1 = 2, and eField's name
            ' (Description by default) selects the column to return. No match returns empty text.
            _dtvView.RowFilter = "NumField1 = " & CInt(eStatus)
            If _dtvView.Count > 0 Then
                sValue = _dtvView(0)(eField.ToString())
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sValue
    End Function

    ''' <summary>
    ''' Returns 0 when the list cannot be loaded or has no row for the status.
    ''' </summary>
    Public Shared Function GetStatusID(ByVal eStatus As ePutawayStatus, ByVal typConnection As IConnectionVars) As Long
        Dim lValue As Long
        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If
            If _dtvView Is Nothing Then
                Return 0
            End If
            _dtvView.RowFilter = "NumField1 = " & CInt(eStatus)
            If _dtvView.Count > 0 Then
                lValue = _dtvView(0)("ID")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lValue
    End Function

    ''' <summary>
    ''' Reverses GetStatusID by finding the row by ID and converting its NumField1 to the enum. An
    ''' unknown ID or an unloaded list returns the enum's zero value.
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal lID As Long, ByVal typConnection As IConnectionVars) As ePutawayStatus
        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then
                Return Nothing
            End If
            _dtvView.RowFilter = "ID = " & lID
            If _dtvView.Count > 0 Then
                GetEnumValue = CInt(_dtvView(0)("NumField1"))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
