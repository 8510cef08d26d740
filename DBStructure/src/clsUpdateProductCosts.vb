Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Writes new product costs that a change elsewhere (a procedure's save, clsProcedure) has worked
''' out: cls_UpdateProductCost holds the standard products and the customers' products with their
''' new costs, whether each set is to be updated, the date of the costs and whether the save is
''' cancelled.
''' </summary>
Public Class clsUpdateProductCosts

    ' The [Product] cost columns a view of new costs may carry.
    Private Shared ReadOnly _asCostColumns As String() = {"CostPrice", "LastMaterialCost", "LastLabourCost", "LastOverheadCost", "LastPackagingCost", "LastExternalProcCost", "LastLandedCost", "LastPurchaseCost"}

    ''' <summary>
    ''' Gives each product of the views that are flagged for update (StdProducts with
    ''' UpdateStdProducts, CustProducts with UpdateCustProducts) the cost columns its row carries,
    ''' and LastCostDate the CostDate; the row's ID (or ProductID) names the product. Nothing is
    ''' written when there is nothing to update or CancelSave is set. In the open transaction when
    ''' there is one (the procedure save's). The code fills these views nowhere: which columns they
    ''' carry is the plainest reading of the entity and the [Product] columns. False on a failure.
    ''' </summary>
    Public Shared Function UpdateProductCosts(ByVal typUpdateProductCost As cls_UpdateProductCost, ByVal typConnection As IConnectionVars) As Boolean
        Try
            If typUpdateProductCost Is Nothing OrElse typUpdateProductCost.CancelSave Then Return True
            If typUpdateProductCost.UpdateStdProducts AndAlso Not UpdateFromView(typUpdateProductCost.StdProducts, typUpdateProductCost.CostDate, typConnection) Then Return False
            If typUpdateProductCost.UpdateCustProducts AndAlso Not UpdateFromView(typUpdateProductCost.CustProducts, typUpdateProductCost.CostDate, typConnection) Then Return False
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    Private Shared Function UpdateFromView(ByVal dtvProducts As DataView, ByVal dteCostDate As Date, ByVal typConnection As IConnectionVars) As Boolean
        If dtvProducts Is Nothing Then Return True
        Dim sIDColumn As String = If(dtvProducts.Table.Columns.Contains("ProductID"), "ProductID", "ID")
        For Each drvProduct As DataRowView In dtvProducts
            Dim htParameters As New Hashtable From {{"@ProductID", CLng(Val(drvProduct(sIDColumn).ToString))}, {"@CostDate", dteCostDate}}
            Dim sSQL As String = " UPDATE [Product] SET [LastCostDate] = @CostDate "
            For Each sColumn As String In _asCostColumns
                If dtvProducts.Table.Columns.Contains(sColumn) Then
                    sSQL &= ", [" & sColumn & "] = @" & sColumn
                    htParameters.Add("@" & sColumn, CDec(Val(drvProduct(sColumn).ToString)))
                End If
            Next
            sSQL &= " WHERE [ID] = @ProductID "
            Dim bOK As Boolean
            If typConnection.dbcConnector.IsInTransaction Then
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            Else
                bOK = typConnection.dbcConnector.ExecSQL(sSQL, htParameters)
            End If
            If Not bOK Then Return False
        Next
        Return True
    End Function

End Class
