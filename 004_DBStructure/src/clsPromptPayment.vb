Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' Prompt payments: payments made on the spot, not against a creditor invoice ([FMS_PromptPayment],
''' lines in [FMS_PromptPaymentLine] (clsPromptPaymentLine), GL distribution in
''' [FMS_PromptPaymentDist] (clsPromptPaymentDist)).
''' </summary>
Public Class clsPromptPayment

    ''' <summary>
    ''' The prompt payment with that ID (an empty one when not found), with its payee address and,
    ''' when bLoadLines, its lines and distribution lines.
    ''' </summary>
    Public Shared Function GetFMS_PromptPayment(ByVal lPromptPaymentID As Long, ByVal typConnection As IConnectionVars, ByVal bLoadLines As Boolean) As cls_FMS_PromptPayment
        Dim typPayment As New cls_FMS_PromptPayment
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [FMS_PromptPayment] WHERE [ID] = " & lPromptPaymentID)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim dtrRow As DataRow = dtsDataset.Tables(0).Rows(0)
                    ' Every column the entity holds under the same name.
                    For Each dtcColumn As DataColumn In dtrRow.Table.Columns
                        Dim prpField As PropertyInfo = GetType(cls_FMS_PromptPayment).GetProperty(dtcColumn.ColumnName)
                        If prpField Is Nothing OrElse IsDBNull(dtrRow(dtcColumn)) Then Continue For
                        If prpField.PropertyType.IsEnum Then
                            prpField.SetValue(typPayment, [Enum].ToObject(prpField.PropertyType, CInt(dtrRow(dtcColumn))))
                        ElseIf prpField.PropertyType.IsPrimitive OrElse prpField.PropertyType Is GetType(String) OrElse prpField.PropertyType Is GetType(Date) OrElse prpField.PropertyType Is GetType(Decimal) Then
                            prpField.SetValue(typPayment, Convert.ChangeType(dtrRow(dtcColumn), prpField.PropertyType, Globalization.CultureInfo.InvariantCulture))
                        End If
                    Next
                    clsAddress.GetAddress(typConnection, typPayment.AddressID, typPayment.Address)
                    If bLoadLines Then
                        typPayment.Lines = clsPromptPaymentLine.GetPromptPaymentLines(typPayment.ID, typConnection)
                        typPayment.DistLines = clsPromptPaymentDist.GetPromptPaymentDistLines(typPayment.ID, typConnection)
                    End If
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPayment
    End Function

End Class
