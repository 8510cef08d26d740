' Reads one creditor invoice export header by ID and maps only its Export_Number and Invoice_Type
' onto the entity.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' Creditor invoice export runs ([FMS_CreditorInvoiceExportHeader]; their lines are
''' clsFMS_CreditorInvoiceExportLines').
''' </summary>
Public Class clsFMS_CreditorInvoiceExportHeader

    ''' <summary>
    ''' The export header with that ID (an empty one when not found).
    ''' </summary>
    Public Shared Function GetFMS_CreditorInvoiceExportHeader(ByVal lExportHeaderID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_CreditorInvoiceExportHeader
        ' Created before the query, so a missing ID or a failed query still returns this default
        ' instance; the caller gets no exception, only the logged error.
        Dim typHeader As New cls_FMS_CreditorInvoiceExportHeader
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [FMS_CreditorInvoiceExportHeader] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lExportHeaderID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim dtrRow As DataRow = dtsDataset.Tables(0).Rows(0)
                    typHeader.Export_Number = dtrRow("Export_Number").ToString
                    ' Invoice_Type is checked for DBNull before CInt, leaving the entity's default
                    ' when the column is NULL; Export_Number needs no check because ToString turns
                    ' DBNull into an empty string.
                    If Not IsDBNull(dtrRow("Invoice_Type")) Then typHeader.Invoice_Type = CInt(dtrRow("Invoice_Type"))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typHeader
    End Function

End Class
