Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' The lines of a pre-invoice ([FMS_PreInvoiceLines], by PreInvoiceHeaderID).
''' </summary>
Public Class clsPreInvoiceLines

    ''' <summary>
    ''' The lines of one pre-invoice, in the order they were made (empty when none).
    ''' </summary>
    Public Shared Function GetPreInvoiceLines(ByVal lPreInvoiceID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_PreInvoiceLines()
        Dim lstLines As New List(Of cls_FMS_PreInvoiceLines)
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [FMS_PreInvoiceLines] WHERE [PreInvoiceHeaderID] = " & lPreInvoiceID & " ORDER BY [ID] ")
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typLine As New cls_FMS_PreInvoiceLines
                        clsPreInvoiceHeader.FillFromRow(typLine, dtrRow)
                        lstLines.Add(typLine)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstLines.ToArray
    End Function

End Class
