' Builds the UPDATE that marks every import exception of one stock order as cleared; the caller
' runs the returned SQL.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The import exceptions logged against stock orders ([StockOrderImportExceptions]), as
''' clsCustomerOrderImportException does for customer orders.
''' </summary>
Public Class clsStockOrderImportException

    Public Shared Function GetSQL_ClearAllExceptions(lStockOrderID As Long, typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " UPDATE [StockOrderImportExceptions] "
            strSQL &= " SET [IsExceptionCleared] = " & CInt(YesNoType.Yes)
            ' Rows already cleared are set again, so running the statement twice leaves the same
            ' result.
            strSQL &= " WHERE [StockOrderID] = " & lStockOrderID
        Catch e As Exception
            ' On a failure the caller gets a LogCriticalError call naming this method instead of
            ' the UPDATE, so running it clears nothing.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

End Class
