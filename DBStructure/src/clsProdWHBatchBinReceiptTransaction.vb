' Builds, without running it, one SQL INSERT that links a stock transaction to a production
' warehouse batch bin receipt and stores the receipt's stock-on-hand quantity on that link. If
' building the text raises an exception, the error goes to the connection's handler and an empty
' string is returned, so a caller should check for "" before executing.
Option Explicit On
Imports System.Data.SqlClient
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

Public Class clsProdWHBatchBinReceiptTransaction
    Public Shared Function GetSQL_Insert_WMS_ProdWHBatchBinReceiptTransaction(typProdWHBatchBinReceipt As cls_WMS_ProdWHBatchBinReceipt, lTransactionID As Long, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typProdWHBatchBinReceipt
                sSQL = " INSERT INTO [WMS_ProdWHBatchBinReceiptTransaction] "
                sSQL &= " ( "
                sSQL &= "  [StockTransactionID] "
                sSQL &= ", [ProdWHBatchBinReceiptID] "
                sSQL &= ", [SOHQty] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' The transaction ID comes from the caller, while the receipt ID and SOHQty are
                ' read from the receipt object.
                sSQL &= "  " & lTransactionID
                sSQL &= ", " & .ID
                sSQL &= ", " & .SOHQty
                sSQL &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function
End Class
