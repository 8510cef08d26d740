''' <summary>
''' Builds SQL for subcontractor payment operations at header level; the one builder here marks the
''' payment headers of an invoice as cancelled.
''' </summary>
Public Class clsSubcontractorPaymentFunction

	Public Shared Function GetSQL_CancelSubcontractorPaymentByInvoiceID(lInvoiceID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""

		Try
			' The cancelled status ID is looked up on each call and converted with Val, so a
			' non-numeric result becomes 0.
			Dim lStatusID As Long = Val(clsSubcontractorPaymentStatusVar.GetValue(eSubcontractorPaymentStatus.CANCELLED, LANTAVIA.Enums.ReturnTypes.ID, typConnection))
			sSQL = " UPDATE [SubcontractorPaymentHeader] "
			sSQL &= " SET [StatusID] = " & CStr(lStatusID)
			sSQL &= " WHERE [InvoiceID] = " & CStr(lInvoiceID)
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return (sSQL)
	End Function

End Class
