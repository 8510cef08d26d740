' Finds sales orders with a status flag of 1 or 2 that have an unshipped line for any of the given
' product IDs. It builds one SQL query, runs it through the connection's connector and maps each
' result row to a cls_SalesOrder carrying only the ID and the combined order number.
Option Explicit On
Option Strict On

Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsSalesOrderProduct

    Public Shared Function GetOutstandingSalesOrdersContainingProducts(ByVal lstProductIDs As List(Of Long), ByVal typConnection As IConnectionVars) As List(Of cls_SalesOrder)
        Dim lstSalesOrders As New List(Of cls_SalesOrder)()

        Try
            Dim sbQuery As New Text.StringBuilder()
            sbQuery.AppendLine("SELECT DISTINCT [SalesOrder].[ID]")
            ' Order and back-order numbers are joined with a hyphen, so OrderNo "1001" with
            ' BackOrderNo "2" is returned as "1001-2".
            sbQuery.AppendLine("       , [SalesOrder].[OrderNo] + '-' + [SalesOrder].[BackOrderNo] AS [OrderNo]")
            sbQuery.AppendLine("FROM   [SalesOrder]")
            ' DISTINCT ensures an order with several matching outstanding lines is
            ' returned only once.
            sbQuery.AppendLine("       INNER JOIN [SalesOrderLine] ON [SalesOrder].[ID] = [SalesOrderLine].[SalesOrderID]")
            sbQuery.AppendLine("       INNER JOIN [Param] [P_OperationalStatus] ON [SalesOrder].[OperationalStatusID] = [P_OperationalStatus].[ID]")
            sbQuery.AppendLine("WHERE [P_OperationalStatus].[NumField1] IN (1, 2)")    '1=New Order, 2=In Progress (excluding 'Abandoned', 'Complete' and 'Held')
            ' An empty lstProductIDs would produce "IN ()", which the database rejects, so an
            ' empty list is returned without querying.
            If lstProductIDs.Count = 0 Then Return lstSalesOrders
            ' The Long IDs are written straight into the SQL text, so a list of 5 and 9 gives "IN
            ' (5, 9)".
            sbQuery.AppendLine(String.Format("      AND [SalesOrderLine].[ProductID] IN ({0})", String.Join(", ", lstProductIDs)))
            ' A line counts as outstanding when the ordered and shipped quantities differ.
            sbQuery.AppendLine("      AND [SalesOrderLine].[QtyOrdered] <> [SalesOrderLine].[QtyShipped]")

            Dim dsSalesOrders As DataSet = typConnection.dbcConnector.GetDataSet(sbQuery.ToString())

            For Each drwRow As DataRow In dsSalesOrders.Tables(0).Rows
                Dim cls_NewSalesOrder As New cls_SalesOrder() With {.ID = CLng(drwRow("ID")), _
                                                                    .OrderNo = CStr(drwRow("OrderNo"))}
                lstSalesOrders.Add(cls_NewSalesOrder)
            Next
        Catch ex As Exception
            ' After an error, the method returns whatever orders were added before it failed.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstSalesOrders
    End Function

End Class
