' Two shared server-queue helpers handle customer order despatch. The first reads the pick
' trace-out rows for the customer order named by a queue entry's ReferenceID and adds one product
' batch record per row to a list the caller supplies. The second loads that order with its lines,
' batch details and batches, sets its operational status from the delivery flag, and stamps the
' despatch date and user. It saves the order only when at least one line has shipped quantity.
' Both helpers send exceptions to the connection's error handler and return False on failure.
Imports DBStructure.clsProductImage
Imports DBStructure.clsProduct
Imports DBStructure.clsSupplierPOLine
Imports DBStructure.clsCustomerOrderBatchDetail
Imports DBStructure.clsCustomerOrderLine
Imports DBStructure.clsCustomerOrder
Imports DBStructure.clsProductBatch
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.InterfacesWin
Imports DevExpress.Utils.StructuredExceptionHandling.Native
Imports LANTAVIA.Interfaces

Partial Public Class clsServerQueue

#Region " Get Customer Order Pick Trace Out Batches and Post to WMS_ProductBatch "
    ''' <summary>
    ''' Appends to lstProductBatches without clearing it, so any entries already in the list are
    ''' kept. Returns True once every row has been added.
    ''' </summary>
    Private Shared Function GetCustomerOrderPickTraceOutBatches(ByVal typServerQueue As cls_ServerQueue, ByRef lstProductBatches As List(Of cls_WMS_ProductBatch), ByVal typConnection As IConnectionVars) As Boolean

        Try

            Dim strSQL As String = ""
            strSQL = "SELECT ServerCustomerOrderPickTraceOut.*, CustomerOrderLine.ProductID FROM ServerCustomerOrderPickTraceOut "
            strSQL += " INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = ServerCustomerOrderPickTraceOut.CustomerOrderLineID "
            ' The queue entry's ReferenceID is used as the customer order ID. The join adds each
            ' trace-out row's ProductID from its order line.
            strSQL += " WHERE ServerCustomerOrderPickTraceOut.CustomerOrderID = " & typServerQueue.ReferenceID

            Dim dstDataSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Dim typProductBatch As cls_WMS_ProductBatch
            Dim typError As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)
            ' Only the Error result stops the method; any other result goes on to the row loop.
            If typError = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Return False
            End If

            For i As Integer = 0 To dstDataSet.Tables(0).Rows.Count - 1
                Dim dtrDataRow As DataRow = dstDataSet.Tables(0).Rows(i)

                typProductBatch = New cls_WMS_ProductBatch
                typProductBatch.DocumentType = eWMS_DocumentType.CustomerOrder
                typProductBatch.DocumentID = typServerQueue.ReferenceID
                ' Columns are assigned straight from the row, so a DBNull in any of them raises an
                ' exception and leads to the Catch block.
                typProductBatch.ProductID = dtrDataRow("ProductID")
                typProductBatch.SerialBatch = dtrDataRow("SerialBatch").ToString
                typProductBatch.DocumentLineID = dtrDataRow("CustomerOrderLineID")
                ' Each trace-out row counts as one unit. For example, three rows for the same
                ' order line give three batch records of quantity 1 each.
                typProductBatch.Quantity = 1.0R
                typProductBatch.GradeID = dtrDataRow("GradeID")
                typProductBatch.BinLocationID = dtrDataRow("BinLocationID")
                'Rev 2.20
                typProductBatch.AuthorisedUserID = dtrDataRow("AuthorisedUserID")
                'End Rev 2.20
                lstProductBatches.Add(typProductBatch)

                dtrDataRow = Nothing
            Next

            Return True

        Catch ex As Exception
            ' Rows added before the exception stay in the caller's list even though False is
            ' returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
#End Region
    'end Rev 2.5

#Region "Despatch Customer Order"

    'Rev 6.0
    'Rev 5.4
    Private Shared Function DespatchCustOrder(ByVal typServerQueue As cls_ServerQueue, ByVal typConnection As IConnectionVars, typRePriceConsignment As IRepriceConsignment) As Boolean
        ' Every Exit Try path reaches the final Return False. Only the result of
        ' UpdateCustomerOrder can make this method return True.
        Try

            'get the cust order
            Dim typCustomerOrder As cls_CustomerOrder = GetCustomerOrder(typServerQueue.ReferenceID, typConnection, False)

            'get the cust order line
            If Populate_CustomerOrderLines(typCustomerOrder, typConnection) = False Then Exit Try

            'Rev 4.3
            'Rev 2.30
            'Populate customer order batch detail(this will have been split from the customer order line in order to update serial number during production)
            Dim dvwDataview As DataView = GetCustomerOrderBatchDetails(typCustomerOrder.ID, typConnection)
            'Rev 8.4
            For k As Integer = 0 To dvwDataview.Count - 1
                ' Each batch detail row is attached to the order line whose ID matches its
                ' CustomerOrderLineID. A row that matches no line is dropped.
                For Each typCustomerOrderLine As cls_CustomerOrderLine In typCustomerOrder.CustomerOrderLines
                    If typCustomerOrderLine.ID = dvwDataview.Item(k)("CustomerOrderLineID") Then
                        typCustomerOrderLine.BatchDetailLines.Add(Populate_CustomerOrderBatchDetail(dvwDataview, typConnection, k))
                        'PN 1.3 lets set the dispatch bin ID here so down the line the bin tracking will work
                        If typCustomerOrder.DispatchBinID = 0 Then
                            ' The first batch detail attached sets the dispatch bin. Later details
                            ' leave it alone once it is non-zero.
                            typCustomerOrder.DispatchBinID = typCustomerOrderLine.BatchDetailLines(typCustomerOrderLine.BatchDetailLines.Count - 1)._BinLocationID
                        End If
                        ' Stops after the first matching line, so a detail row is never attached
                        ' twice.
                        Exit For
                    End If
                Next
            Next
            'End Rev 2.30
            'End Rev 4.3

            'get the custOrder extra charges
            Dim dstExtraCharges As DataSet = clsCustomerOrderExtraCharges.GetCustomerExtraChargesDataset(typCustomerOrder, typConnection)

            'Rev 8.4
            If PopulateCustomerOrderBatches(typCustomerOrder, typConnection) = False Then Return False
            'End Rev 6.0
            Dim blnTracedOut As Boolean = False
            GetOrderShipmentDetails(typCustomerOrder, typConnection)

            ' Chooses between two CUSTOMER_ORDER_PHYSICAL_STATUS parameter entries based on
            ' whether delivery is required.
            If typCustomerOrder.DeliveryRequired = YesNoType.Yes Then
                'despatch flag set / trace state
                typCustomerOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 9, ReturnTypes.NumField1, False)
            Else
                'despatch flag set / trace state
                typCustomerOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 6, ReturnTypes.NumField1, False)
            End If
            For Each typCustLine As cls_CustomerOrderLine In typCustomerOrder.CustomerOrderLines
                ' One line with QtyShipped above zero is enough to allow the save.
                If typCustLine.QtyShipped > 0 Then blnTracedOut = True : Exit For
            Next

            'set whether to trace out
            typCustomerOrder.DespatchDate = System.DateTime.Now
            'Rev 2.6
            typCustomerOrder.LastUserID = typServerQueue.UserID
            ' The handler now carries the queue entry's user for the update call that follows.
            typConnection.chlHandler.UserID = typServerQueue.UserID
            'End Rev 2.6
            If blnTracedOut = False Then Return False
            'Rev 9.0 changed to extended version of RE
            'Rev 12.4
            Return clsCustomerOrder.UpdateCustomerOrder(typCustomerOrder, True, False, typConnection, typRePriceConsignment, False, False, True, "")
            'End Rev 12.4
        Catch ex As Exception
            ' The error is reported, and control then falls through to Return False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Exit Try
        End Try
        Return False
    End Function
    'end Rev 5.4
    'end Rev 6.0



#End Region

End Class
