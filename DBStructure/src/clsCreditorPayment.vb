Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Payments to creditors ([FMS_CreditorPaymentsHeader], paid by cheques of [FMS_ChequeRegister]):
''' the undoing of a bulk payment's cheques and the remittance advice of a payment.
''' </summary>
Public Class clsCreditorPayment

    ''' <summary>
    ''' Puts the cheques of a bulk payment's payments back to status lStatusID, free of creditor and
    ''' amount, for the same batch as the removal of those payments.
    ''' </summary>
    Public Shared Function GetSQL_RollbackCheque_WithBulkPaymentID(ByVal lBulkPaymentID As Long, ByVal lStatusID As Long, ByVal typConnection As IConnectionVars) As String
        Return " UPDATE [FMS_ChequeRegister] SET [StatusID] = " & lStatusID & ", [CreditorID] = 0, [Amount] = 0, [StatusChangedBy] = " & typConnection.chlHandler.UserID &
               " WHERE [ID] IN (SELECT [ChequeID] FROM [FMS_CreditorPaymentsHeader] WHERE [BulkPaymentID] = " & lBulkPaymentID & " AND [ChequeID] > 0) " & vbNewLine
    End Function

    ''' <summary>
    ''' Prints the remittance advice of a payment to the PDF file sFileName.
    ''' </summary>
    Public Shared Function PrintRemittanceToPDF(ByVal lCreditorPaymentID As Long, ByVal sFileName As String, ByVal typConnection As IConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Using frmRemittance As New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.Fin_CreditorPayment_Remittance, enumLANTAVIAFormsOutputDestination.File)
                frmRemittance.Criteria("CreditorPaymentID") = lCreditorPaymentID
                frmRemittance.SetLegacyArguments(lCreditorPaymentID)
                frmRemittance.ReportFilename = sFileName
                bOK = frmRemittance.Print
            End Using
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' The remittance advice of a payment as a PDF in memory; an empty stream when it cannot be
    ''' printed.
    ''' </summary>
    Public Shared Function GetRemittancePDFStream(ByVal lCreditorPaymentID As Long, ByVal typConnection As IConnectionVars) As IO.MemoryStream
        Dim msRemittance As New IO.MemoryStream
        Try
            Using frmRemittance As New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.Fin_CreditorPayment_Remittance, enumLANTAVIAFormsOutputDestination.EmailAttachment)
                frmRemittance.Criteria("CreditorPaymentID") = lCreditorPaymentID
                frmRemittance.SetLegacyArguments(lCreditorPaymentID)
                frmRemittance.ReportStream = msRemittance
                If Not frmRemittance.Print Then msRemittance = New IO.MemoryStream
            End Using
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return msRemittance
    End Function

End Class
