Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The product lines of a sales quote ([SalesOrderLine_Quote]). The quote lines have the
''' columns of the template lines (clsSalesOrderLine_Template), so the SQL and the reading of a
''' row are those of the template lines on the quote tables; a quote's lines are saved afresh
''' (deleted and inserted again), as the template lines are.
''' </summary>
Public Class clsSalesOrderLine_Quote

    ' The template lines' SQL for the quote lines.
    Private Shared Function ForQuoteTables(ByVal sTemplateSQL As String) As String
        Return Replace(sTemplateSQL, "SalesOrderLine_Template", "SalesOrderLine_Quote", Compare:=CompareMethod.Text).Replace("SalesOrder_Template", "SalesOrder_Quote")
    End Function

    Public Shared Function GetSQL_SalesOrderLine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal bInclProductImage As Boolean = False) As String
        Return ForQuoteTables(clsSalesOrderLine_Template.GetSQL_SalesOrderLine(typConnection, "", bInclProductImage)) & sCondition
    End Function

    ''' <summary>The quote's lines in line order; empty when none or on an error.</summary>
    Public Shared Function GetSalesOrderLines(ByVal lSalesOrderID As Long, ByVal typConnection As IConnectionVars) As cls_SalesOrderLine()
        Dim lstLines As New List(Of cls_SalesOrderLine)
        Try
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_SalesOrderLine(typConnection, " WHERE [SalesOrderID] = @SalesOrderID ORDER BY [ID] ", False), "Table", New Hashtable From {{"@SalesOrderID", lSalesOrderID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsLines)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    For iRow As Integer = 0 To dtsLines.Tables(0).Rows.Count - 1
                        lstLines.Add(clsSalesOrderLine_Template.Populate_SalesOrderLine(dtsLines, typConnection, iRow))
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstLines.ToArray
    End Function

    ''' <summary>
    ''' Saves the quote's lines in the caller's open transaction: the stored lines are deleted and
    ''' each line with a product is inserted again (taking its new ID), with its stock quantities
    ''' worked out from its unit. False on the first failure.
    ''' </summary>
    Public Shared Function SaveSalesOrderLines(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As IConnectionVars) As Boolean
        Try
            If Not typConnection.dbcConnector.ExecTransaction("DELETE FROM SalesOrderLine_Quote WHERE SalesOrderID = @SalesOrderID", New Hashtable From {{"@SalesOrderID", typSalesOrder.ID}}) Then Return False
            If typSalesOrder.SalesOrderLines Is Nothing Then Return True
            For Each typLine As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                If typLine.ProductID = 0 Then typLine._IsDeleted = True
                If typLine._IsDeleted Then Continue For
                typLine.SalesOrderID = typSalesOrder.ID
                typLine.SOHQtyOrdered = typLine.QtyOrdered * typLine._UOMConvQty
                typLine.SOHQtyShipped = typLine.QtyShipped * typLine._UOMConvQty
                typLine.SOHQuantity = Math.Max(typLine.SOHQtyOrdered, typLine.SOHQtyShipped)
                If Not typConnection.dbcConnector.ExecTransaction(ForQuoteTables(clsSalesOrderLine_Template.GetSQL_Insert_SalesOrderLine(typLine, typConnection))) Then Return False
                typLine.ID = typConnection.dbcConnector.Identity
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
