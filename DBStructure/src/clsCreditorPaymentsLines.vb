Imports LANTAVIA.Interfaces

''' <summary>
''' The lines of creditor payments ([FMS_CreditorPaymentsLines], by CreditorPaymentsHeaderID).
''' </summary>
Public Class clsCreditorPaymentsLines

    ''' <summary>
    ''' Deletes the lines of every payment of a bulk payment run.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_CreditorPaymentsLines_WithBulkPaymentID(ByVal lBulkPaymentID As Long, ByVal typConnection As IConnectionVars) As String
        Return " DELETE FROM [FMS_CreditorPaymentsLines] WHERE [CreditorPaymentsHeaderID] IN (SELECT [ID] FROM [FMS_CreditorPaymentsHeader] WHERE [BulkPaymentID] = " & lBulkPaymentID & ") " & vbNewLine
    End Function

End Class
