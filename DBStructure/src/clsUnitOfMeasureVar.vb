' Looks up unit-of-measure parameter fields by ID from one DataView that is loaded once and shared
' by every caller. GetValue loads the view on first use through LoadData, then filters it by ID
' and reads the column named by the requested return type.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

Imports DBConnector
Imports CentralHandlerLibrary
Imports System.Data.OleDb
Imports LANTAVIA.Entities
Imports ManageParameters

Public Class clsUnitOfMeasureVar

    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("UNIT_OF_MEASURE", True)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError)
        End Try
    End Sub

    Public Shared Function GetValue(ByVal lParamID As Long, ByVal typConnection As IConnectionVars, Optional ByVal eField As ReturnTypes = ReturnTypes.ID) As String
        Dim sReturn As String = ""

        Try
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If
            ' Loading failed, so an empty string comes back and the next call tries the load
            ' again.
            If _dtvView Is Nothing Then
                Return ""
            End If
            ' The filter stays on the shared view after the call; each call sets its own filter
            ' first.
            _dtvView.RowFilter = "ID = " & lParamID
            If _dtvView.Count > 0 Then
                sReturn = _dtvView.Item(0).Item(eField.ToString)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError)
        End Try

        Return sReturn
    End Function

End Class
