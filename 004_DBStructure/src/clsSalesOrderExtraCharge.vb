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
                        clsCustomerOrderLine.FillFromRow(typCharge, row)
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
            bSuccess = typConnection.dbcConnector.ExecTransaction("DELETE FROM [" & sTable & "] WHERE SalesOrderID = " & typSalesOrder.ID)
            If Not bSuccess OrElse typSalesOrder.SalesOrderExtraCharges Is Nothing Then Return bSuccess
            For Each typCharge As cls_SalesOrderExtraCharge In typSalesOrder.SalesOrderExtraCharges
                bSuccess = (clsCustomerOrderLine.SaveMembers(typCharge, sTable, 0, New Dictionary(Of String, Object) From {{"SalesOrderID", typSalesOrder.ID}}, typConnection) > 0)
                If Not bSuccess Then Exit For
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try
        Return bSuccess
    End Function

End Class
