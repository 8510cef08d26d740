Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' The parameter view is loaded once and shared by every caller until the process ends.
''' </summary>
Public Class clsSalesPriceFieldVar
	'''<summary>SALES_PRICE_FIELD from PARAMETERS table</summary>
	Private Shared _dtvView As DataView = Nothing
	''' <summary>
	''' LoadData Method
	''' Retrieve field values from database
	''' </summary>
	''' <param name="typConnection">Connection variables</param>
	''' <remarks>
	''' This procedure handles data extraction from database tables
	''' or business logic processing.
	''' </remarks>
	Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)

		Try

			_dtvView = typConnection.prmParameters.GetParamDataView("SALES_PRICE_FIELD", True, False)
		Catch ex As Exception

			' On failure the view stays Nothing, so the next lookup tries to load it again.
			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

		End Try

	End Sub
	''' <summary>
	''' GetValue Method
	''' Retrieve field values from database
	''' </summary>
	''' <param name="eStatus">E status</param>
	''' <param name="typConnection">Connection variables</param>
	''' <param name="eField">E field</param>
	''' <returns>String</returns>
	''' <remarks>
	''' This procedure handles data extraction from database tables
	''' or business logic processing.
	''' </remarks>
	Public Overloads Shared Function GetValue(ByVal eStatus As eSalesPriceField, ByVal typConnection As IConnectionVars, _
					Optional ByVal eField As ReturnTypes = ReturnTypes.DESCRIPTION) As String

		' An empty string is returned when no row matches or an error is handled.
		Dim strReturnValue As String = ""
		Try
			If (_dtvView Is Nothing) Then
				LoadData(typConnection)
			End If
			If (_dtvView Is Nothing) Then
				Return "" ' this should not happen !
			End If

			' Each lookup replaces the filter left by the previous one on the shared view.
			_dtvView.RowFilter = "NumField1 = " & CInt(eStatus)
			If (_dtvView.Count > 0) Then
				' The enum member's name is used as the column name, so each ReturnTypes name
				' must match a column in the view.
				strReturnValue = _dtvView(0)(eField.ToString)
			End If
		Catch ex As Exception

			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

		End Try
		Return strReturnValue
	End Function
	''' <summary>
	''' GetEnumValue Method
	''' Retrieve field values from database
	''' </summary>
	''' <param name="lStatusID">Status identifier</param>
	''' <param name="typConnection">Connection variables</param>
	''' <returns>eSalesPriceField</returns>
	''' <remarks>
	''' This procedure handles data extraction from database tables
	''' or business logic processing.
	''' </remarks>
	Public Overloads Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As IConnectionVars) As eSalesPriceField
		' When no row has this ID, the enum's zero value is returned.
		Dim eReturnValue As eSalesPriceField
		Try
			If (_dtvView Is Nothing) Then
				LoadData(typConnection)
			End If
			If (_dtvView Is Nothing) Then
				Return eSalesPriceField.e_Empty ' this should not happen !
			End If

			_dtvView.RowFilter = "ID = " & lStatusID
			If (_dtvView.Count > 0) Then
				eReturnValue = CInt(_dtvView(0)("NumField1"))
			End If
		Catch ex As Exception

			typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

		End Try
		Return eReturnValue
	End Function
End Class
