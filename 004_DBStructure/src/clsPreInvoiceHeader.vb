Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' Pre-invoices: invoices being prepared by an invoice run before they become invoices
''' ([FMS_PreInvoiceHeader]; lines in [FMS_PreInvoiceLines], clsPreInvoiceLines).
''' </summary>
Public Class clsPreInvoiceHeader

    ''' <summary>
    ''' Copies every column of a row into the entity's property of the same name (NULLs and
    ''' columns it lacks are skipped).
    ''' </summary>
    Friend Shared Sub FillFromRow(ByVal oEntity As Object, ByVal dtrRow As DataRow)
        For Each dtcColumn As DataColumn In dtrRow.Table.Columns
            Dim prpField As PropertyInfo = oEntity.GetType.GetProperty(dtcColumn.ColumnName)
            If prpField Is Nothing OrElse Not prpField.CanWrite OrElse IsDBNull(dtrRow(dtcColumn)) Then Continue For
            If prpField.PropertyType.IsEnum Then
                prpField.SetValue(oEntity, [Enum].ToObject(prpField.PropertyType, CInt(dtrRow(dtcColumn))))
            ElseIf prpField.PropertyType.IsPrimitive OrElse prpField.PropertyType Is GetType(String) OrElse prpField.PropertyType Is GetType(Date) OrElse prpField.PropertyType Is GetType(Decimal) Then
                prpField.SetValue(oEntity, Convert.ChangeType(dtrRow(dtcColumn), prpField.PropertyType, Globalization.CultureInfo.InvariantCulture))
            End If
        Next
    End Sub

    ''' <summary>
    ''' The pre-invoice header with that ID (an empty one when not found).
    ''' </summary>
    Public Shared Function GetFMS_PreInvoiceHeader(ByVal lPreInvoiceID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_PreInvoiceHeader
        Dim typHeader As New cls_FMS_PreInvoiceHeader
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [FMS_PreInvoiceHeader] WHERE [ID] = " & lPreInvoiceID)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    FillFromRow(typHeader, dtsDataset.Tables(0).Rows(0))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typHeader
    End Function

End Class
