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
                                 " WHERE [WarehouseID] = @WarehouseID AND [PrincipalID] = @PrincipalID AND [InStockTake] = " & CInt(YesNoType.Yes)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@WarehouseID", lWarehouseID}, {"@PrincipalID", lPrincipalID}})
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

    ''' <summary>
    ''' Groups packaged stock on the stocktake lines view: a line of a package (PackageID above 0)
    ''' is counted as the package, whole. Unless bPostCountStockDisplay (the counted figures from
    ''' the database are being shown), such a line shows its original quantity (SOHQty) as its
    ''' counted quantity (CountQty). Views without these columns are left as they are.
    ''' </summary>
    Public Shared Sub ProcessPackagedStock(ByVal dvView As DataView, ByVal bPostCountStockDisplay As Boolean, ByVal typConnection As IConnectionVars)
        Try
            If bPostCountStockDisplay OrElse dvView Is Nothing OrElse dvView.Table Is Nothing Then Exit Sub
            With dvView.Table.Columns
                If Not (.Contains("PackageID") AndAlso .Contains("SOHQty") AndAlso .Contains("CountQty")) Then Exit Sub
            End With
            For Each drvLine As DataRowView In dvView
                If Val(drvLine("PackageID").ToString) > 0 Then drvLine.Row("CountQty") = drvLine.Row("SOHQty")
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
