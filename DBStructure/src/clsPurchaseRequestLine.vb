Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The lines of a purchase request ([PurchaseRequestLine]), read with their product and unit for
''' the request's document.
''' </summary>
Public Class clsPurchaseRequestLine

    ''' <summary>
    ''' The request's lines in line order with the product's code and description (ProductCode, and
    ''' ProductDesc from the product unless the line has its own) and the unit's code
    ''' (ProductUOMCode); a sundry request's lines (bSundryType) need not name a product. The grid
    ''' name sGridName names the screen or document; the columns are the same for every one.
    ''' Nothing on an error.
    ''' </summary>
    Public Shared Function GetPurchaseRequestLines(ByVal lPurchaseRequestID As Long, ByVal bSundryType As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal sGridName As String = "") As DataView
        Try
            Dim sSQL As String = " SELECT [PurchaseRequestLine].*, [Product].[Code] AS [ProductCode], [Product].[ShortDescription] AS [ProductShortDesc] " &
                                 " , [P_UOM].[Code] AS [ProductUOMCode] " &
                                 " FROM [PurchaseRequestLine] " &
                                 " LEFT JOIN [Product] ON [Product].[ID] = [PurchaseRequestLine].[ProductID] " &
                                 " LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON [ProductUOM].[ID] = [PurchaseRequestLine].[ProductUOMID] " &
                                 " LEFT JOIN [Param] AS [P_UOM] ON [P_UOM].[ID] = [ProductUOM].[UOMID] " &
                                 " WHERE [PurchaseRequestLine].[PurchaseRequestID] = @PurchaseRequestID"
            If Not bSundryType Then sSQL &= " AND [PurchaseRequestLine].[ProductID] > 0 "
            sSQL &= " ORDER BY [PurchaseRequestLine].[LineNumber], [PurchaseRequestLine].[ID] "
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@PurchaseRequestID", lPurchaseRequestID}})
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
