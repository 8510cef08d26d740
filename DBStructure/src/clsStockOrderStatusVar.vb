' Maps StockOrderStatus enum values to and from rows of the STOCK_ORDER_STATUS parameter list,
' which is fetched once into a shared DataView on first use. Both lookups set the view's RowFilter
' and read the first match, with NumField1 holding the enum's integer value, and pass any
' exception to the connection's error handler.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

Public Class clsStockOrderStatusVar

    ''' <summary>
    ''' Shared across all calls; stays Nothing until the first lookup and keeps whatever RowFilter
    ''' the last lookup set.
    ''' </summary>
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)
        Try

            _dtvView = typConnection.prmParameters.GetParamDataView("STOCK_ORDER_STATUS", True, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function GetValue(ByVal eType As StockOrderStatus, ByVal typConnection As IConnectionVars, Optional ByVal eField As LANTAVIA.Enums.ReturnTypes = 6) As String

        Dim sVal As String = ""

        Try

            If _dtvView Is Nothing Then LoadData(typConnection)
            ' If loading left the view Nothing, return an empty string instead of filtering a null
            ' view.
            If _dtvView Is Nothing Then Return ""

            _dtvView.RowFilter = "NumField1 = " & CInt(eType)

            ' The column is picked by the enum member's name, so eField must name a column of the
            ' view; with no matching row the empty string is returned.
            If _dtvView.Count > 0 Then sVal = _dtvView.Item(0)(eField.ToString)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sVal

    End Function

    Public Shared Function GetEnumValue(ByVal lID As Long, ByVal typConnection As IConnectionVars) As StockOrderStatus

        Try

            If _dtvView Is Nothing Then LoadData(typConnection)
            ' Exiting here, like finding no matching ID, returns the enum's default value 0.
            If _dtvView Is Nothing Then Exit Function

            _dtvView.RowFilter = "ID = " & lID

            ' NumField1 is converted implicitly to the enum, so a row whose NumField1 is 3 yields
            ' the member with value 3.
            If _dtvView.Count > 0 Then GetEnumValue = _dtvView.Item(0)("NumField1")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
