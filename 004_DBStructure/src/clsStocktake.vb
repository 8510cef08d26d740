Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Stocktakes ([Stocktake]) and the stock they hold: while a stocktake counts a warehouse's
''' stock, its batch/bin rows ([WMS_ProdWHBatchBin]) carry InStockTake = 1.
''' </summary>
Public Class clsStocktake

    ''' <summary>
    ''' True when stock of this principal in this warehouse is held by a stocktake (a stocktake
    ''' limited to the principal, where the warehouse as a whole is not in stocktake).
    ''' </summary>
    Public Shared Function WarehousePrincipal_InStockTake(lWarehouseID As Long, lPrincipalID As Long, typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = " SELECT COUNT(*) AS [NumRows] FROM [WMS_ProdWHBatchBin] " &
                                 " WHERE [WarehouseID] = " & lWarehouseID & " AND [PrincipalID] = " & lPrincipalID & " AND [InStockTake] = " & CInt(YesNoType.Yes)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    Return Val(dtsDataset.Tables(0).Rows(0).Item("NumRows").ToString) > 0
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
