' Caches the PURCHASE_ORDER_FIN_STATUS parameter list in one shared DataView and translates
' between status enum values, parameter IDs and text columns. Either lookup loads the view on
' first use, and each lookup overwrites the view's RowFilter before reading, so all callers share
' one filter state.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsPurchaseOrderFinStatusVar
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)
        Try

            _dtvView = typConnection.prmParameters.GetParamDataView("PURCHASE_ORDER_FIN_STATUS", True, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function GetValue(ByVal eStatus As ePurchaseOrderFinStatus, _
                                     ByVal typConnection As IConnectionVars, _
                                     Optional ByVal eField As ReturnTypes = ReturnTypes.Description) As String
        Dim sResult As String = ""
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return ""

            ' Rows are matched on NumField1, which holds the enum's number.
            _dtvView.RowFilter = "NumField1 = " & eStatus

            ' eField picks the column by enum name, so the default Description reads the
            ' Description column; when no row matches, the result is "".
            If _dtvView.Count > 0 Then sResult = _dtvView.Item(0)(eField.ToString)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function

    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As IConnectionVars) As ePurchaseOrderFinStatus
        Dim sResult As ePurchaseOrderFinStatus
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            ' If loading fails, the result is 1; if the ID matches no row, the result stays at the
            ' enum's default of 0.
            If _dtvView Is Nothing Then Return 1

            _dtvView.RowFilter = "ID = " & lStatusID

            If _dtvView.Count > 0 Then sResult = _dtvView.Item(0)("NumField1")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function
End Class
