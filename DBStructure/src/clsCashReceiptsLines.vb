' Reads the lines of one cash receipt from [FMS_CashReceiptsLines] into cls_FMS_CashReceiptsLines
' objects. GetFMS_CashReceiptsLines runs the select and passes each row index to
' Populate_FMS_CashReceiptsLines, which fills one object from that row. Failures are reported
' through the connection's handler, and the caller still gets a result.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' The lines of a cash receipt ([FMS_CashReceiptsLines]): the debtor document (DocRefTypeID,
''' DocRefID) each part of the receipt pays.
''' </summary>
Public Class clsCashReceiptsLines

    ''' <summary>
    ''' Row lRow of a select holding [FMS_CashReceiptsLines]' columns (NULLs give zeros).
    ''' </summary>
    Public Shared Function Populate_FMS_CashReceiptsLines(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_CashReceiptsLines
        Dim typLine As New cls_FMS_CashReceiptsLines
        Try
            With dtsDataset.Tables(0).Rows(CInt(lRow))
                ' Val reads the text form, so a DBNull (empty text) becomes 0, and only the
                ' leading number counts, e.g. "12abc" gives 12.
                typLine.DocRefTypeID = CLng(Val(.Item("DocRefTypeID").ToString))
                typLine.DocRefID = CLng(Val(.Item("DocRefID").ToString))
                typLine.AmountPaid = CDec(Val(.Item("AmountPaid").ToString))
                typLine.DiscountAllowed = CDec(Val(.Item("DiscountAllowed").ToString))
                typLine.Adjustments = CDec(Val(.Item("Adjustments").ToString))
                typLine.WithholdingTaxAmount = Val(.Item("WithholdingTaxAmount").ToString)
            End With
        Catch ex As Exception
            ' Fields set before the failing column keep their values, so a partly filled line is
            ' returned.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typLine
    End Function

    ''' <summary>
    ''' The lines of one cash receipt, in the order they were entered.
    ''' </summary>
    Public Shared Function GetFMS_CashReceiptsLines(ByVal lCashReceiptsHeaderID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_CashReceiptsLines()
        Dim lstLines As New List(Of cls_FMS_CashReceiptsLines)
        Try
            ' The header ID is passed as a parameter, and ORDER BY [ID] keeps the lines in the
            ' order they were inserted.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [FMS_CashReceiptsLines] WHERE [CashReceiptsHeaderID] = @CashReceiptsHeaderID ORDER BY [ID] ", "Table", New Hashtable From {{"@CashReceiptsHeaderID", lCashReceiptsHeaderID}})
            ' With no rows (True) or an error, the list stays empty, so the caller gets a
            ' zero-length array, never Nothing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For iRow As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        ' Each row index is passed to Populate_FMS_CashReceiptsLines, which reads
                        ' the same dataset.
                        lstLines.Add(Populate_FMS_CashReceiptsLines(dtsDataset, typConnection, iRow))
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstLines.ToArray
    End Function

End Class
