Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The stock transaction advices sent back to the customer's Global Messenger system
''' ([GM_STRIN_rec], columns GMSTRIN_ and the field name of cls_GM_StockTransactionAdvice), made
''' from the customer's transaction requests ([GM_STROut_rec], columns GMSTROUT_ and the field name
''' of cls_GM_StockTransactionRequest). Written in the caller's open transaction when there is one.
''' </summary>
Public Class clsGMStockTransactionAdvice

    ''' <summary>
    ''' Writes the advice: its own ID is the table's, DownloadFlag No until the customer takes it.
    ''' False on a failure.
    ''' </summary>
    Public Shared Function InsertTransactionAdvice(ByVal typAdvice As cls_GM_StockTransactionAdvice, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = " INSERT INTO [GM_STRIN_rec] ( [GMSTRIN_BATCHNO], [GMSTRIN_MESSAGETYPE], [GMSTRIN_LINENUMBER], [GMSTRIN_CUSTORDERNO], [GMSTRIN_ORDERDATE] " &
                                 " , [GMSTRIN_CUSTORDERTYPE], [GMSTRIN_PRODUCTCODE], [GMSTRIN_REFERENCE], [GMSTRIN_TRANSACTIONQTY], [GMSTRIN_PORDERNUMBER], [GMSTRIN_DELIVERYDOCKETNO] " &
                                 " , [GMSTRIN_INVOICENUMBER], [GMSTRIN_CANCELTYPE], [GMSTRIN_CANCELSUCCESSFLAG], [GMSTRIN_COMMENTS], [GMSTRIN_DOWNLOADFLAG] ) " &
                                 " VALUES ( @BatchNo, @MessageType, @LineNumber, @CustOrderNo, @OrderDate, @CustOrderType, @ProductCode, @Reference, @TransactionQty, @POrderNumber " &
                                 " , @DeliveryDocketNo, @InvoiceNumber, @CancelType, @CancelSuccessFlag, @Comments, @DownloadFlag ) "
            Dim htParameters As New Hashtable
            With typAdvice
                htParameters.Add("@BatchNo", .BatchNo)
                htParameters.Add("@MessageType", .MessageType)
                htParameters.Add("@LineNumber", .LineNumber)
                htParameters.Add("@CustOrderNo", .CustOrderNo)
                htParameters.Add("@OrderDate", .OrderDate)
                htParameters.Add("@CustOrderType", .CustOrderType)
                htParameters.Add("@ProductCode", .ProductCode)
                htParameters.Add("@Reference", .Reference)
                htParameters.Add("@TransactionQty", .TransactionQty)
                htParameters.Add("@POrderNumber", .POrderNumber)
                htParameters.Add("@DeliveryDocketNo", .DeliveryDocketNo)
                htParameters.Add("@InvoiceNumber", .InvoiceNumber)
                htParameters.Add("@CancelType", CInt(.CancelType))
                htParameters.Add("@CancelSuccessFlag", CInt(.CancelSuccessFlag))
                htParameters.Add("@Comments", .Comments)
                htParameters.Add("@DownloadFlag", CInt(.DownloadFlag))
            End With
            If typConnection.dbcConnector.IsInTransaction Then Return typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            Return typConnection.dbcConnector.ExecSQL(sSQL, htParameters)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Answers the customer's transaction request lTransactionRequestID with an advice of type
    ''' sMessageType ("E" when its order is cancelled) for dQty: the request's batch, order,
    ''' line and product, with the docket, invoice and purchase order numbers given and sComments.
    ''' False (sComments then tells why) when the request is not found or the write fails.
    ''' </summary>
    Public Shared Function AddTransactionAdvice(ByVal lTransactionRequestID As Long, ByVal sMessageType As String, ByVal dQty As Double,
                                                ByVal sDeliveryDocketNo As String, ByVal sInvoiceNumber As String, ByVal sPOrderNumber As String,
                                                ByRef sComments As String, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim dtsRequest As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [GM_STROut_rec] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lTransactionRequestID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRequest)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType._True
                    sComments = "Transaction request " & lTransactionRequestID & " not found"
                    Return False
            End Select
            Dim drRequest As DataRow = dtsRequest.Tables(0).Rows(0)
            Dim typAdvice As New cls_GM_StockTransactionAdvice
            With typAdvice
                .BatchNo = drRequest("GMSTROUT_BATCHNO").ToString
                .MessageType = sMessageType
                .LineNumber = CInt(Val(drRequest("GMSTROUT_LINENUMBER").ToString))
                .CustOrderNo = drRequest("GMSTROUT_CUSTOMERORDERNO").ToString
                If Not IsDBNull(drRequest("GMSTROUT_DOCUMENTDATE")) Then .OrderDate = CDate(drRequest("GMSTROUT_DOCUMENTDATE"))
                .CustOrderType = drRequest("GMSTROUT_CUSTOMERORDERTYPE").ToString
                .ProductCode = drRequest("GMSTROUT_PRODUCTCODE").ToString
                .TransactionQty = dQty
                .POrderNumber = sPOrderNumber
                .DeliveryDocketNo = sDeliveryDocketNo
                .InvoiceNumber = sInvoiceNumber
                .CancelType = CType(CInt(Val(drRequest("GMSTROUT_CANCELTYPE").ToString)), eGMCancelType)
                .Comments = sComments
                .DownloadFlag = YesNoType.No
            End With
            Return InsertTransactionAdvice(typAdvice, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Advises the customer of a stock adjustment of dQty of product sProductCode on dteDate, with
    ''' its reason as comment and its reference. The code names no message type for it: "A"
    ''' (adjustment) is the plainest reading. False on a failure.
    ''' </summary>
    Public Shared Function AddStockAdjustAdvice(ByVal dteDate As Date, ByVal dQty As Double, ByVal sReason As String, ByVal sProductCode As String,
                                                ByVal sReference As String, ByVal typConnection As IConnectionVars) As Boolean
        Dim typAdvice As New cls_GM_StockTransactionAdvice With {.MessageType = "A", .OrderDate = dteDate, .TransactionQty = dQty, .Comments = sReason,
                                                                 .ProductCode = sProductCode, .Reference = sReference, .DownloadFlag = YesNoType.No}
        Return InsertTransactionAdvice(typAdvice, typConnection)
    End Function

End Class
