Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The batches and bins a stock order's lines are ordered and received in ([StockOrderBatchDetail]).
''' </summary>
Public Class clsStockOrderBatchDetail

    ''' <summary>
    ''' The SELECT of batch lines with their grade (GradeCode, GradeDesc) and bin (BinLocationCode,
    ''' BinLocationDesc), as a derived table named StockOrderBatchDetail; sCondition (its own WHERE /
    ''' ORDER BY) names its columns.
    ''' </summary>
    Public Shared Function GetSQL_StockOrderBatchDetail(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Return " SELECT * FROM ( SELECT [StockOrderBatchDetail].* " &
               ", [Grade].[Code] AS [GradeCode], [Grade].[Description] AS [GradeDesc] " &
               ", [WMS_BinLocation].[Code] AS [BinLocationCode], [WMS_BinLocation].[Description] AS [BinLocationDesc] " &
               " FROM [StockOrderBatchDetail] " &
               " LEFT JOIN [Param] AS [Grade] ON [Grade].[ID] = [StockOrderBatchDetail].[GradeID] " &
               " LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = [StockOrderBatchDetail].[BinLocationID] " &
               " ) AS [StockOrderBatchDetail] " & sCondition
    End Function

    ''' <summary>
    ''' The batch lines of the order by line, for the grid or document sGridName names; Nothing when
    ''' the query fails.
    ''' </summary>
    Public Shared Function GetStockorderBatchDetails(ByVal lStockOrderID As Long, ByVal typConnection As IConnectionVars, Optional ByVal sGridName As String = "") As DataView
        Try
            Dim dtsBatches As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_StockOrderBatchDetail(typConnection, " WHERE [StockOrderID] = @StockOrderID ORDER BY [StockOrderLineID], [ID] "), "Table", New Hashtable From {{"@StockOrderID", lStockOrderID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsBatches) = TrueFalseErrorType._Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return Nothing
            End If
            Return New DataView(dtsBatches.Tables(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

End Class
