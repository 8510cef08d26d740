' Translates between eMFGCostUpdateGroup values and rows of the MFG_COST_UPDATE_GROUPS parameter
' table, which is held in one shared DataView. Both lookups load that view on first use and then
' set its RowFilter before reading the first matching row, so each call replaces the filter left
' by the previous one.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Public Class clsMFGCostUpdateGroupVar
  ' Enum class for table MFG_COST_UPDATE_GROUPS
  Private Shared _dtvView As DataView

  Private Shared Sub LoadData(typConnection As IConnectionVars)
    Try

      _dtvView = typConnection.prmParameters.GetParamDataView("MFG_COST_UPDATE_GROUPS", True, False)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  Public Shared Function GetValue(eUpdateColumn As eMFGCostUpdateGroup, typConnection As IConnectionVars,
  Optional eField As LANTAVIA.Enums.ReturnTypes = LANTAVIA.Enums.ReturnTypes.Description) As String
    Dim strVal As String = ""
  
    Try
      If _dtvView Is Nothing Then LoadData(typConnection)
      ' If loading failed, an empty string is returned instead of retrying the load.
      If _dtvView Is Nothing Then Return ""
      ' The enum's integer value selects the row, e.g. a member equal to 3 gives "NumField1 = 3";
      ' the column read is named by eField, such as Description.
      _dtvView.RowFilter = "NumField1 = " & CInt(eUpdateColumn)
      If _dtvView.Count > 0 Then
        strVal = CStr(_dtvView(0)(eField.ToString()))
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return strVal
  End Function

  Public Shared Function GetEnumValue(lStatusID As Long, typConnection As IConnectionVars) As eMFGCostUpdateGroup
    Dim eVal As eMFGCostUpdateGroup
    Try
      If _dtvView Is Nothing Then LoadData(typConnection)
      ' Returning Nothing here yields the enum's zero value.
      If _dtvView Is Nothing Then Return Nothing
      _dtvView.RowFilter = "ID = " & lStatusID
      If _dtvView.Count > 0 Then
        eVal = CType(CInt(_dtvView(0)("NumField1")), eMFGCostUpdateGroup)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    ' When no row has that ID, eVal keeps its default of zero.
    Return eVal
  End Function

End Class ' clsMFGCostUpdateGroupVar
