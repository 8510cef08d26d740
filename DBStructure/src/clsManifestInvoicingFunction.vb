' Builds UPDATE statements for a single TMS_Manifest row without running them: its financial
' status, its fully-invoiced flag and invoiced total, and its SPAEmailedFlag. Each builder returns
' an empty string if it cannot build its statement, and the caller decides when and where to
' execute the text.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Public Class clsManifestInvoicingFunction
    Public Shared Function GetSQL_UpdateManifestFinancialStatus(ByVal lManifestID As Long, ByVal eStatus As eSubcontractorPaymentStatus, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_UpdateManifestFinancialStatus = ""

        Try
            ' The enum value is translated to its database ID. A result below 1 shows the
            ' SubcontractorPaymentInvoicing_8 message with the status and leaves the SQL empty.
            Dim lStatusID As Long = clsSubcontractorPaymentStatusVar.GetValue(eStatus, ReturnTypes.ID, typConnection)
            If lStatusID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("SubcontractorPaymentInvoicing_8", MsgBoxStyle.Exclamation, New String() {eStatus})
                Exit Function
            End If

            GetSQL_UpdateManifestFinancialStatus = " UPDATE [TMS_Manifest] SET [FinancialStatusID] = " & lStatusID & " WHERE [ID] = " & lManifestID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Public Shared Function GetSQL_UpdateManifestFullyInvoicedStatusAndInvoiceTotal(ByVal lManifestID As Long, ByVal ynFullyInvoiced As LANTAVIA.Enums.YesNoType, ByVal decInvoiceAmount As Decimal, ByVal lInvoiceID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_UpdateManifestFullyInvoicedStatusAndInvoiceTotal = ""

        Try
            GetSQL_UpdateManifestFullyInvoicedStatusAndInvoiceTotal = " UPDATE [TMS_Manifest] SET [FullyInvoicedFlag] = " & CInt(ynFullyInvoiced)

            ' InvoicedTotal is reduced by the amount, written with the invariant culture so the
            ' decimal separator is always a period; for example, 125.50 gives "InvoicedTotal =
            ' InvoicedTotal - 125.50".
            GetSQL_UpdateManifestFullyInvoicedStatusAndInvoiceTotal &= " , InvoicedTotal = InvoicedTotal - " & decInvoiceAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)

            ' CreditorInvoiceID is reset to 0 only when it equals lInvoiceID; a link to any other
            ' invoice is kept.
            GetSQL_UpdateManifestFullyInvoicedStatusAndInvoiceTotal &= " , CreditorInvoiceID = (SELECT CASE WHEN [TMS_Manifest].CreditorInvoiceID = " & lInvoiceID & " THEN 0 ELSE [TMS_Manifest].CreditorInvoiceID END) "

            GetSQL_UpdateManifestFullyInvoicedStatusAndInvoiceTotal &= " WHERE [ID] = " & lManifestID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Public Shared Function GetSQL_UpdateManifestSPAEmailedFlag(ByVal lManifestID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_UpdateManifestSPAEmailedFlag = ""

        Try
            ' The flag is always set to 1; nothing here clears it.
            GetSQL_UpdateManifestSPAEmailedFlag = " UPDATE [TMS_Manifest] SET [SPAEmailedFlag] = 1 "

            GetSQL_UpdateManifestSPAEmailedFlag &= " WHERE [ID] = " & lManifestID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

End Class
