Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' Cash receipts from debtors: their numbers (AUTO_NUMBER series CASH_RECEIPT and, for receipts
''' entered before they are banked, PRE_CASH_RECEIPT) and a receipt with its lines.
''' </summary>
Public Class clsCashReceipt

    ''' <summary>
    ''' A subquery giving the next cash receipt number (for "SET @CashReceiptNo = (...)").
    ''' </summary>
    Public Shared Function GetCashReceiptNo(ByVal typConnection As IConnectionVars) As String
        Return clsCommonFunctions.GenerateNumber(typConnection, clsAutoNumber.CashReceipt)
    End Function

    ''' <summary>
    ''' A subquery giving the next pre-cash receipt number (held in FolioNo).
    ''' </summary>
    Public Shared Function GetPreCashReceiptNo(ByVal typConnection As IConnectionVars) As String
        Return clsCommonFunctions.GenerateNumber(typConnection, clsAutoNumber.PreCashReceipt)
    End Function

    ''' <summary>
    ''' A cash receipt with its lines (an empty header when not found).
    ''' </summary>
    Public Shared Function GetCashReceiptDetail(ByVal lCashReceiptID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_CashReceiptsHeader
        Dim typCashReceipt As cls_FMS_CashReceiptsHeader = clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(lCashReceiptID, typConnection)
        Try
            If typCashReceipt IsNot Nothing AndAlso typCashReceipt.ID > 0 Then typCashReceipt.Details = clsCashReceiptsLines.GetFMS_CashReceiptsLines(typCashReceipt.ID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCashReceipt
    End Function

End Class
