' Looks up rows of the COST_UPDATE_METHOD parameter list, cached in one shared DataView that
' either lookup loads on first use. GetValue goes from an eCostUpdateMethod value to a text
' column, and GetEnumValue goes from a row ID back to the enum. Each lookup replaces the view's
' RowFilter, so the filter left behind by one call is never relied on by the next.
Option Explicit On
Option Strict On

Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces


Public Class clsCostUpdateMethodVar
	'******************************************************************************
	Private Shared _dtvView As DataView
	'******************************************************************************
	Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)
		Try
			_dtvView = typConnection.prmParameters.GetParamDataView("COST_UPDATE_METHOD", True, False)

		Catch e As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
		End Try

	End Sub
	Public Shared Function GetValue(ByVal eStatus As eCostUpdateMethod, ByVal typConnection As IConnectionVars, Optional ByVal eField As ReturnTypes = ReturnTypes.Description) As String
		GetValue = ""
		Try
			' Lazy load: if loading fails the view stays Nothing, so the next call tries to load
			' again.
			If _dtvView Is Nothing Then
				LoadData(typConnection)
			End If

			If _dtvView Is Nothing Then Return ""
			_dtvView.RowFilter = "NumField1 = " & eStatus

			If _dtvView.Count > 0 Then
				' The ReturnTypes member name is the column name, e.g. ReturnTypes.Description
				' reads the "Description" column; no matching row returns "".
				GetValue = CStr(_dtvView(0)(eField.ToString))

			End If
		Catch e As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
		End Try

	End Function

	Public Shared Function GetEnumValue(lStatusID As Long, ByVal typConnection As IConnectionVars) As eCostUpdateMethod
		GetEnumValue = eCostUpdateMethod.FIFO
		Try
			If _dtvView Is Nothing Then
				LoadData(typConnection)
			End If

			If _dtvView Is Nothing Then Return eCostUpdateMethod.FIFO
			_dtvView.RowFilter = "ID = " & lStatusID

			If _dtvView.Count > 0 Then
				GetEnumValue = CType(_dtvView(0).Item("NumField1"), eCostUpdateMethod)
			Else
				' An unknown ID, a failed load or an exception all yield FIFO, so callers cannot
				' tell a real FIFO row from a miss.
				GetEnumValue = eCostUpdateMethod.FIFO

			End If
		Catch e As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
		End Try

	End Function
End Class
