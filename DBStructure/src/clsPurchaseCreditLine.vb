Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The product lines of a purchase credit ([PurchaseCreditLine]), read with their product and
''' unit for the credit's documents.
''' </summary>
Public Class clsPurchaseCreditLine

    ''' <summary>
    ''' The credit's lines in line order with the product's code and descriptions (ProductCode,
    ''' ProductDesc, ProductShortDesc) and the unit's code (ProductUOMCode). Nothing on an error.
    ''' </summary>
    Public Shared Function GetPurchaseCreditLines(ByVal lPurchaseCreditID As Long, ByVal typConnection As IConnectionVars) As DataView
        Try
            Dim sSQL As String = " SELECT [PurchaseCreditLine].*, [Product].[Code] AS [ProductCode], [Product].[LongDescription] AS [ProductDesc] " &
                                 " , [Product].[ShortDescription] AS [ProductShortDesc], [P_UOM].[Code] AS [ProductUOMCode] " &
                                 " FROM [PurchaseCreditLine] " &
                                 " LEFT JOIN [Product] ON [Product].[ID] = [PurchaseCreditLine].[ProductID] " &
                                 " LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON [ProductUOM].[ID] = [PurchaseCreditLine].[ProductUOMID] " &
                                 " LEFT JOIN [Param] AS [P_UOM] ON [P_UOM].[ID] = [ProductUOM].[UOMID] " &
                                 " WHERE [PurchaseCreditLine].[PurchaseCreditID] = @PurchaseCreditID ORDER BY [PurchaseCreditLine].[LineNumber], [PurchaseCreditLine].[ID] "
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@PurchaseCreditID", lPurchaseCreditID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsLines) = TrueFalseErrorType._Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return Nothing
            End If
            Return New DataView(dtsLines.Tables(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

End Class
