Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The batch / bin lines of a purchase credit's lines ([PurchaseCreditBatchDetail]): which batch,
''' grade and bin each returned quantity comes from.
''' </summary>
Public Class clsPurchaseCreditBatchDetail

    ''' <summary>
    ''' The credit's batch lines by credit line with the grade's code (GradeCode) and the bin's
    ''' code (BinLocationCode). Nothing on an error.
    ''' </summary>
    Public Shared Function GetPurchaseCreditBatchDetails(ByVal lPurchaseCreditID As Long, ByVal typConnection As IConnectionVars) As DataView
        Try
            Dim sSQL As String = " SELECT [PurchaseCreditBatchDetail].*, [GradeParam].[Code] AS [GradeCode], [WMS_BinLocation].[Code] AS [BinLocationCode] " &
                                 " FROM [PurchaseCreditBatchDetail] " &
                                 " LEFT JOIN [Param] AS [GradeParam] ON [GradeParam].[ID] = [PurchaseCreditBatchDetail].[GradeID] " &
                                 " LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = [PurchaseCreditBatchDetail].[BinLocationID] " &
                                 " WHERE [PurchaseCreditBatchDetail].[PurchaseCreditID] = @PurchaseCreditID" &
                                 " ORDER BY [PurchaseCreditBatchDetail].[PurchaseCreditLineID], [PurchaseCreditBatchDetail].[ID] "
            Dim dtsBatches As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@PurchaseCreditID", lPurchaseCreditID}})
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
