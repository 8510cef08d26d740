''' <summary>
''' The delivery charge accounts of a debtor or sender/receiver (DeliveryChargeAccount), keyed by
''' ReferenceID.
''' </summary>
Public Class clsDeliveryChargeAccount

    ''' <summary>
    ''' The batch that replaces the stored accounts of each referenced debtor or sender/receiver with
    ''' the list: the stored rows go, one row per entry is inserted. An empty list gives "".
    ''' </summary>
    Public Shared Function SaveDebtorDeliveryChargeAccountDetails(ByVal lstAccounts As List(Of cls_DeliveryChargeAccount), ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            If lstAccounts Is Nothing Then Return ""
            For Each lReferenceID As Long In lstAccounts.Select(Function(x) x.ReferenceID).Distinct
                sSQL &= " DELETE FROM [DeliveryChargeAccount] WHERE [ReferenceID] = " & lReferenceID & vbNewLine
            Next
            For Each typAccount As cls_DeliveryChargeAccount In lstAccounts
                sSQL &= " INSERT INTO [DeliveryChargeAccount] ([ReferenceID]) VALUES (" & typAccount.ReferenceID & ") " & vbNewLine
            Next
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

End Class
