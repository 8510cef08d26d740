Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' Payments to creditors ([FMS_CreditorPaymentsHeader]: ID, PaymentNo, PaymentDate, CreditorID,
''' BulkPaymentID when made in a bulk payment run); their lines are clsCreditorPaymentsLines'.
''' </summary>
Public Class clsCreditorPaymentsHeader

    ''' <summary>
    ''' The payment with that ID (an empty one when not found).
    ''' </summary>
    Public Shared Function GetFMS_CreditorPaymentsHeader(ByVal lCreditorPaymentID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_CreditorPaymentsHeader
        Dim typPayment As New cls_FMS_CreditorPaymentsHeader
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [ID], [PaymentNo], [PaymentDate], [CreditorID] FROM [FMS_CreditorPaymentsHeader] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lCreditorPaymentID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(0)
                        typPayment.ID = CLng(.Item("ID"))
                        typPayment.PaymentNo = .Item("PaymentNo").ToString
                        If Not IsDBNull(.Item("PaymentDate")) Then typPayment.PaymentDate = CDate(.Item("PaymentDate"))
                        typPayment.CreditorID = CLng(Val(.Item("CreditorID").ToString))
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPayment
    End Function

    ''' <summary>
    ''' Deletes the payments of a bulk payment run (their lines first: clsCreditorPaymentsLines).
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_CreditorPaymentsHeader_WithBulkPaymentID(ByVal lBulkPaymentID As Long, ByVal typConnection As IConnectionVars) As String
        Return " DELETE FROM [FMS_CreditorPaymentsHeader] WHERE [BulkPaymentID] = " & lBulkPaymentID & " " & vbNewLine
    End Function

End Class
