Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The extra charges of a sales order ([SalesOrderExtraCharge], a quote's in sTable
''' [SalesOrderExtraCharge_Quote]): read into the order's
''' SalesOrderExtraCharges and saved back with it (delete and re-insert), as
''' clsCustomerOrderExtraCharges does for customer orders.
''' </summary>
Public Class clsSalesOrderExtraCharge

    ''' <summary>
    ''' The order's charge rows (with the charge's code and description as ChargeCode /
    ''' ChargeDesc), also loaded into the order's SalesOrderExtraCharges. Nothing on an exception.
    ''' </summary>
    Public Shared Function GetSalesOrderExtraCharges(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As IConnectionVars, Optional ByVal sTable As String = "SalesOrderExtraCharge") As DataSet
        Try
            Dim sSQL As String = " SELECT [" & sTable & "].*, [ChargeParam].[Code] AS [ChargeCode], [ChargeParam].[Description] AS [ChargeDesc] " &
                                 " FROM [" & sTable & "] LEFT JOIN [Param] AS [ChargeParam] ON [ChargeParam].[ID] = [" & sTable & "].[ChargeID] " &
                                 " WHERE [" & sTable & "].[SalesOrderID] = " & typSalesOrder.ID & " ORDER BY [" & sTable & "].[ID] "
            Dim dtsCharges As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            PopulateSalesOrderExtraCharges(dtsCharges, typSalesOrder, typConnection)
            Return dtsCharges
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces the order's SalesOrderExtraCharges with the rows of dtsDataset (empty when none).
    ''' False when the query failed.
    ''' </summary>
    Public Shared Function PopulateSalesOrderExtraCharges(ByVal dtsDataset As DataSet, ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim lstCharges As New List(Of cls_SalesOrderExtraCharge)
            typSalesOrder.SalesOrderExtraCharges = lstCharges.ToArray
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType._False
                    For Each row As DataRow In dtsDataset.Tables(0).Rows
                        Dim typCharge As New cls_SalesOrderExtraCharge
                        Fill_SalesOrderExtraCharge(typCharge, row)
                        lstCharges.Add(typCharge)
                    Next
                    typSalesOrder.SalesOrderExtraCharges = lstCharges.ToArray
            End Select
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Deletes the order's stored charges and inserts those it holds now (each column a stored
    ''' member of the charge), in the caller's open transaction. False on the first failure.
    ''' </summary>
    Public Shared Function SaveSalesOrderExtraCharges(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As IConnectionVars, Optional ByVal sTable As String = "SalesOrderExtraCharge") As Boolean
        Dim bSuccess As Boolean = False
        Try
            bSuccess = typConnection.dbcConnector.ExecTransaction("DELETE FROM [" & sTable & "] WHERE SalesOrderID = @SalesOrderID", New Hashtable From {{"@SalesOrderID", typSalesOrder.ID}})
            If Not bSuccess OrElse typSalesOrder.SalesOrderExtraCharges Is Nothing Then Return bSuccess
            For Each typCharge As cls_SalesOrderExtraCharge In typSalesOrder.SalesOrderExtraCharges
                bSuccess = (clsCustomerOrderLine.SaveColumns(Columns_SalesOrderExtraCharge(typCharge), sTable, 0, New Dictionary(Of String, Object) From {{"SalesOrderID", typSalesOrder.ID}}, typConnection) > 0)
                If Not bSuccess Then Exit For
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Fills the cls_SalesOrderExtraCharge from the row, column by column: each column the row holds and that is not
    ''' empty fills the member of its name, or the member of its name with a leading underscore
    ''' (a looked-up column); the other members keep their values.
    ''' </summary>
    Private Shared Sub Fill_SalesOrderExtraCharge(ByVal typCharge As cls_SalesOrderExtraCharge, ByVal row As DataRow)
        With typCharge
            If clsCustomerOrderLine.HasValue(row, "ChargeCode") Then ._ChargeCode = row("ChargeCode").ToString
            If clsCustomerOrderLine.HasValue(row, "ChargeDesc") Then ._ChargeDesc = row("ChargeDesc").ToString
            If clsCustomerOrderLine.HasValue(row, "Tax") Then .Tax = CDbl(row("Tax"))
            If clsCustomerOrderLine.HasValue(row, "ChargeTotal") Then .ChargeTotal = CDbl(row("ChargeTotal"))
            If clsCustomerOrderLine.HasValue(row, "DiscAmount") Then .DiscAmount = CDbl(row("DiscAmount"))
            If clsCustomerOrderLine.HasValue(row, "ChargeID") Then .ChargeID = CLng(row("ChargeID"))
            If clsCustomerOrderLine.HasValue(row, "ChargeTaxID") Then .ChargeTaxID = CLng(row("ChargeTaxID"))
        End With
    End Sub

    ''' <summary>
    ''' The columns the cls_SalesOrderExtraCharge is saved to, column by column: each stored member (not ID, not the
    ''' looked-up ones with a leading underscore) under its own name.
    ''' </summary>
    Private Shared Function Columns_SalesOrderExtraCharge(ByVal typCharge As cls_SalesOrderExtraCharge) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"Tax", typCharge.Tax},
            {"ChargeTotal", typCharge.ChargeTotal},
            {"DiscAmount", typCharge.DiscAmount},
            {"ChargeID", typCharge.ChargeID},
            {"ChargeTaxID", typCharge.ChargeTaxID}}
    End Function

End Class
