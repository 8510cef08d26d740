' Looks up fields of the CREDITOR_INVOICE_TYPE parameter rows for an e_Creditor_Invoice_Type
' value. The rows are held in one shared DataView, loaded from typConnection.prmParameters the
' first time the constructor or GetValue needs it. Because the view is shared, every instance and
' caller uses the same cached rows and the same RowFilter.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

Public Class clsCreditorInvoiceTypeVar

	''' <summary>
	''' Shared across all instances and loaded once. Later calls never reload it, so changes to the
	''' parameter rows are not picked up.
	''' </summary>
	Private Shared dtvDataview As DataView = Nothing

	Public Sub New(ByVal typConnection As IConnectionVars)

		Try

			LoadData(typConnection)

		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)
		Try

			' Returns early when the view already exists, so the parameter rows are fetched once.
			If dtvDataview IsNot Nothing Then Exit Sub
			dtvDataview = typConnection.prmParameters.GetParamDataView("CREDITOR_INVOICE_TYPE", True, False)

		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Filters the shared view to the row whose Numfield1 matches eStatus, then returns the column
	''' chosen by eReturnField as text. A missing row, more than one match, or an eReturnField
	''' without a case returns an empty string.
	''' </summary>
	Public Shared Function GetValue(ByVal eStatus As e_Creditor_Invoice_Type, ByVal eReturnField As ReturnTypes, ByVal typConnection As IConnectionVars) As String

		Dim sReturnedValue As String = ""

		Try

			If IsNothing(dtvDataview) Then LoadData(typConnection)

			With dtvDataview

				' Setting RowFilter changes the shared view, so the last filter stays in place for
				' the next caller.
				.RowFilter = " [Numfield1] = " & Val(eStatus)
				If .Count = 1 Then

					Select Case eReturnField

						Case ReturnTypes.Description
							sReturnedValue = .Item(0)("Description").ToString
						Case ReturnTypes.ID
							sReturnedValue = .Item(0)("ID").ToString
						Case ReturnTypes.NumField1
							sReturnedValue = .Item(0)("NumField1").ToString
						Case ReturnTypes.NumField2
							sReturnedValue = .Item(0)("NumField2").ToString
						Case ReturnTypes.NumField3
							sReturnedValue = .Item(0)("NumField3").ToString
						Case ReturnTypes.NumField4
							sReturnedValue = .Item(0)("NumField4").ToString
						Case ReturnTypes.NumField5
							sReturnedValue = .Item(0)("NumField5").ToString
						Case ReturnTypes.FlagField1
							sReturnedValue = .Item(0)("FlagField1").ToString
						Case ReturnTypes.FlagField2
							sReturnedValue = .Item(0)("FlagField2").ToString
						Case ReturnTypes.FlagField3
							sReturnedValue = .Item(0)("FlagField3").ToString
						Case ReturnTypes.FlagField4
							sReturnedValue = .Item(0)("FlagField4").ToString
						Case ReturnTypes.FlagField5
							sReturnedValue = .Item(0)("FlagField5").ToString
						Case ReturnTypes.TextField1
							sReturnedValue = .Item(0)("TextField1").ToString
						Case ReturnTypes.TextField2
							sReturnedValue = .Item(0)("TextField2").ToString
						Case ReturnTypes.TextField3
							sReturnedValue = .Item(0)("TextField3").ToString
						Case ReturnTypes.TextField4
							sReturnedValue = .Item(0)("TextField4").ToString
						Case ReturnTypes.TextField5
							sReturnedValue = .Item(0)("TextField5").ToString

					End Select

				End If

			End With

		Catch ex As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sReturnedValue

	End Function

End Class
