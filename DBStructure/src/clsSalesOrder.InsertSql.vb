' Builds the SQL text of a single INSERT into the SalesOrder table from a cls_SalesOrder object,
' and answers order-number lookups for the advanced text boxes. The insert is assembled in two
' passes: first the bracketed column list, then a VALUES list whose entries must line up
' one-for-one with those columns. String values are formatted by the connection's Str2SQL and
' dates by Date2SQL; other values are appended as they convert to text. The order number is the
' one value left as a parameter, @OrderNo, for the caller to bind. Lookups are handed straight to
' clsCommonFunctions.GetDetail against the SalesOrder table.
Imports System.Data.SqlClient
Imports AdvancedTextBox
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Partial Public Class clsSalesOrder

    Implements iGetDetails


    Public Shared Function GetSQL_Insert_SalesOrder(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bDespatch As Boolean = False) As String
        ' Starts empty. If building throws part way, the Catch reports it and whatever text was
        ' built up to that point is returned.
        Dim strSQLAns As String = ""
        Try

            With typSalesOrder

                ' The column names from here to the closing bracket fix the order of the VALUES
                ' list below. Adding, removing or moving a column means making the same change at
                ' the same position among the values, or the values will land in the wrong
                ' columns.
                strSQLAns = " INSERT INTO [SalesOrder] "
                strSQLAns = strSQLAns & " ( "
                strSQLAns = strSQLAns & "  [OrderNo] "
                strSQLAns = strSQLAns & ", [BackOrderNo] "
                strSQLAns = strSQLAns & ", [OrderDate] "
                strSQLAns = strSQLAns & ", [CustomerID] "
                strSQLAns = strSQLAns & ", [EmployeeID] "
                strSQLAns = strSQLAns & ", [CustomerReference] "
                strSQLAns = strSQLAns & ", [Reference] "
                strSQLAns = strSQLAns & ", [CustomerPickupFlag] "
                strSQLAns = strSQLAns & ", [DestinationID] "
                strSQLAns = strSQLAns & ", [DestinationManAddress] "
                strSQLAns = strSQLAns & ", [DestinationName] "
                strSQLAns = strSQLAns & ", [DestinationAddressID] "
                strSQLAns = strSQLAns & ", [DestinationContactName] "
                strSQLAns = strSQLAns & ", [DestinationTelephoneNo] "
                strSQLAns = strSQLAns & ", [DestinationAreaID] "
                strSQLAns = strSQLAns & ", [DeliveryFlag] "
                strSQLAns = strSQLAns & ", [DeliveryDate] "
                strSQLAns = strSQLAns & ", [DeliveryTimeFrom] "
                strSQLAns = strSQLAns & ", [DeliveryTimeTo] "
                strSQLAns = strSQLAns & ", [WarehouseID] "
                strSQLAns = strSQLAns & ", [DispatchBinID] "
                strSQLAns = strSQLAns & ", [OperationalStatusID] "
                strSQLAns = strSQLAns & ", [FinancialStatusID] "
                strSQLAns = strSQLAns & ", [Instructions] "
                strSQLAns = strSQLAns & ", [OrderPrinted] "
                strSQLAns = strSQLAns & ", [DespatchDockedPrinted] "
                strSQLAns = strSQLAns & ", [AllowPartialBackorders] "
                strSQLAns = strSQLAns & ", [Operator] "
                strSQLAns = strSQLAns & ", [SubTotal] "
                strSQLAns = strSQLAns & ", [LocalSubTotal] "
                strSQLAns = strSQLAns & ", [TotalExtraCharges] "
                strSQLAns = strSQLAns & ", [LocalTotalExtraCharges] "
                strSQLAns = strSQLAns & ", [Tax] "
                strSQLAns = strSQLAns & ", [LocalTax] "
                strSQLAns = strSQLAns & ", [TotalAmount] "
                strSQLAns = strSQLAns & ", [LocalTotalAmount] "
                strSQLAns = strSQLAns & ", [ExciseDutyAmount] "
                strSQLAns = strSQLAns & ", [IsExciseExempt] "
                strSQLAns = strSQLAns & ", [Notes] "
                strSQLAns = strSQLAns & ", [LastUpdated] "
                strSQLAns = strSQLAns & ", [LastUserID] "
                strSQLAns = strSQLAns & ", [ChargeZoneID] "
                strSQLAns = strSQLAns & ", [DeliveryRunID] "
                strSQLAns = strSQLAns & ", [ConsignmentReference] "
                strSQLAns = strSQLAns & ", [DateEntered] "
                strSQLAns = strSQLAns & ", [EnteredByID] "
                strSQLAns = strSQLAns & ", [SalesmanID] "
                strSQLAns = strSQLAns & ", [SalesAreaID] "
                strSQLAns = strSQLAns & ", [TaxExemptFlag]"
                strSQLAns = strSQLAns & ", [TaxExempt]"
                strSQLAns = strSQLAns & ", [CarrierID] "
                strSQLAns = strSQLAns & ", [IsDirectInvoice] "
                strSQLAns = strSQLAns & ", [IsCreditNote] "
                strSQLAns = strSQLAns & ", [QuoteID] "
                strSQLAns = strSQLAns & ", [CreditStock] "
                strSQLAns = strSQLAns & ", [CreditInvoiceID] "
                strSQLAns = strSQLAns & ", [CreditReasonID] "
                strSQLAns = strSQLAns & ", [DespatchDate] "
                strSQLAns = strSQLAns & ", [InvoiceDate] "
                strSQLAns = strSQLAns & ", [TaxTypeID] "
                strSQLAns = strSQLAns & ", [DeliveryRequired] "
                strSQLAns = strSQLAns & ", [DespatchedByID] "
                strSQLAns = strSQLAns & ", [NumField1] "
                strSQLAns = strSQLAns & ", [NumField2] "
                strSQLAns = strSQLAns & ", [TextField1] "
                strSQLAns = strSQLAns & ", [TextField2] "
                strSQLAns = strSQLAns & ", [TextField3] "
                strSQLAns = strSQLAns & ", [FlagField1] "
                strSQLAns = strSQLAns & ", [FlagField2] "
                strSQLAns = strSQLAns & ", [BulkPickSlipID] "
                strSQLAns = strSQLAns & ", [SubcontractorID] "
                strSQLAns = strSQLAns & ", [TransportModeID] "
                strSQLAns = strSQLAns & ", [TotalCartons] "
                strSQLAns = strSQLAns & ", [IsImported] "
                strSQLAns = strSQLAns & ", [OrderTypeID] "
                strSQLAns = strSQLAns & ", [MFGWarehouseID] "
                strSQLAns = strSQLAns & ", [ProFormaInvoiceID] "
                strSQLAns = strSQLAns & ", [ExportedDate] "
                strSQLAns = strSQLAns & ", [OrderChangedDate] "
                strSQLAns = strSQLAns & ", [OrderSourceID] "
                strSQLAns = strSQLAns & ", [IncotermID] "
                strSQLAns = strSQLAns & ", [ReceiverPort] "
                strSQLAns = strSQLAns & ", [WeighbridgeDocket] "
                strSQLAns = strSQLAns & ", [CurrencyID] "
                strSQLAns = strSQLAns & ", [ExchangeRate] "
                strSQLAns = strSQLAns & ", [AllowReceiptByCarton] "
                ' This column sits between AllowReceiptByCarton and StockReOrderID. Its value is
                ' added under the same bDespatch test just after AllowReceiptByCarton's value,
                ' which keeps both lists the same length.
                If bDespatch Then
                    strSQLAns = strSQLAns & ", [ActualDespatchDate] "
                End If
                strSQLAns = strSQLAns & ", [StockReOrderID] "
                strSQLAns = strSQLAns & ", [WebUserID] "
                strSQLAns = strSQLAns & ", [ManCustAddressFlag] "
                strSQLAns = strSQLAns & ", [ManCustomerName] "
                strSQLAns = strSQLAns & ", [ManCustomerAddress] "
                strSQLAns = strSQLAns & ", [ManCustomerContact] "
                strSQLAns = strSQLAns & ", [TemplateID] "
                strSQLAns = strSQLAns & ", [BoxNumber] "
                strSQLAns = strSQLAns & ", [SourceID] "
                strSQLAns = strSQLAns & ", [ServiceID] "
                strSQLAns = strSQLAns & ", [OrderLinesTypeID] "
                strSQLAns = strSQLAns & ", [FreightCost] "
                strSQLAns = strSQLAns & ", [ExternalConsignmentNo] "
                strSQLAns = strSQLAns & ", [ExternalID]"
                strSQLAns = strSQLAns & ", [CarrierLabelFileName]"
                strSQLAns = strSQLAns & ", [IsTransfer] "
                strSQLAns = strSQLAns & ", [MaxNumberUsed] "
                ' The vbNewLine breaks only split the statement across lines for readability. SQL
                ' treats them as whitespace.
                strSQLAns = strSQLAns & " ) " & vbNewLine
                strSQLAns = strSQLAns & " VALUES " & vbNewLine
                strSQLAns = strSQLAns & " ( "
                ' OrderNo is the only value not written into the text. It stays a named
                ' placeholder, so the command that runs this string must carry an @OrderNo
                ' parameter.
                strSQLAns = strSQLAns & "  @OrderNo "
                ' Text properties go through the connector's Str2SQL, and date properties through
                ' Date2SQL. The connector decides how each value is quoted and formatted for the
                ' database.
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.BackOrderNo)
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Date2SQL(.OrderDate)
                ' ID, numeric and flag properties are joined with VB's & operator. Each one is
                ' placed into the statement as its plain text conversion, with no quoting added.
                strSQLAns = strSQLAns & ", " & .CustomerID
                strSQLAns = strSQLAns & ", " & .EmployeeID
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                strSQLAns = strSQLAns & ", " & .CustomerPickupFlag
                strSQLAns = strSQLAns & ", " & .DestinationID
                strSQLAns = strSQLAns & ", " & .DestinationManAddress
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.DestinationName)
                strSQLAns = strSQLAns & ", " & .DestinationAddressID
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.DestinationContactName)
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.DestinationTelephoneNo)
                strSQLAns = strSQLAns & ", " & .DestinationAreaID
                strSQLAns = strSQLAns & ", " & .DeliveryFlag
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Date2SQL(.DeliveryDate)
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeFrom)
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeTo)
                strSQLAns = strSQLAns & ", " & .WarehouseID
                strSQLAns = strSQLAns & ", " & .DispatchBinID
                strSQLAns = strSQLAns & ", " & .OperationalStatusID
                strSQLAns = strSQLAns & ", " & .FinancialStatusID
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.Instructions)
                strSQLAns = strSQLAns & ", " & .OrderPrinted
                strSQLAns = strSQLAns & ", " & .DespatchDockedPrinted
                strSQLAns = strSQLAns & ", " & .AllowPartialBackorders
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.Operator)
                strSQLAns = strSQLAns & ", " & .SubTotal
                strSQLAns = strSQLAns & ", " & .LocalSubTotal
                strSQLAns = strSQLAns & ", " & .TotalExtraCharges
                strSQLAns = strSQLAns & ", " & .LocalTotalExtraCharges
                strSQLAns = strSQLAns & ", " & .Tax
                strSQLAns = strSQLAns & ", " & .LocalTax
                strSQLAns = strSQLAns & ", " & .TotalAmount
                strSQLAns = strSQLAns & ", " & .LocalTotalAmount
                strSQLAns = strSQLAns & ", " & .ExciseDutyAmount
                strSQLAns = strSQLAns & ", " & .IsExciseExempt
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                ' LastUpdated takes the database server's clock at insert time. Any LastUpdated
                ' value held on the object is ignored.
                strSQLAns = strSQLAns & ", getdate() "
                strSQLAns = strSQLAns & ", " & .LastUserID
                strSQLAns = strSQLAns & ", " & .ChargeZoneID
                strSQLAns = strSQLAns & ", " & .DeliveryRunID
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.ConsignmentReference)
                ' DateEntered is also stamped from the server clock, so a new row gets the same
                ' server time for LastUpdated, DateEntered and OrderChangedDate.
                strSQLAns = strSQLAns & ", GetDate() "
                strSQLAns = strSQLAns & ", " & .EnteredByID
                strSQLAns = strSQLAns & ", " & .SalesmanID
                strSQLAns = strSQLAns & ", " & .SalesAreaID
                strSQLAns = strSQLAns & ", " & .TaxExemptFlag
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.TaxExempt)
                strSQLAns = strSQLAns & ", " & .CarrierID
                strSQLAns = strSQLAns & ", " & .IsDirectInvoice
                strSQLAns = strSQLAns & ", " & .IsCreditNote
                strSQLAns = strSQLAns & ", " & .QuoteID
                strSQLAns = strSQLAns & ", " & .CreditStock
                strSQLAns = strSQLAns & ", " & .CreditInvoiceID
                strSQLAns = strSQLAns & ", " & .CreditReasonID
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Date2SQL(.DespatchDate)
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
                strSQLAns = strSQLAns & ", " & .TaxTypeID
                strSQLAns = strSQLAns & ", " & .DeliveryRequired
                strSQLAns = strSQLAns & ", " & .DespatchedByID
                strSQLAns = strSQLAns & ", " & .NumField1
                strSQLAns = strSQLAns & ", " & .NumField2
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.TextField1)
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.TextField2)
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.TextField3)
                strSQLAns = strSQLAns & ", " & .FlagField1
                strSQLAns = strSQLAns & ", " & .FlagField2
                strSQLAns = strSQLAns & ", " & .BulkPickSlipID
                strSQLAns = strSQLAns & ", " & .SubcontractorID
                strSQLAns = strSQLAns & ", " & .TransportModeID
                strSQLAns = strSQLAns & ", " & .TotalCartons
                strSQLAns = strSQLAns & ", " & .IsImported
                strSQLAns = strSQLAns & ", " & .OrderTypeID
                strSQLAns = strSQLAns & ", " & .MFGWarehouseID
                strSQLAns = strSQLAns & ", " & .ProFormaInvoiceID
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Date2SQL(.ExportedDate)
                ' OrderChangedDate is the third server-clock column. It does not come from the
                ' object.
                strSQLAns = strSQLAns & ", getdate() "
                strSQLAns = strSQLAns & ", " & .OrderSourceID
                strSQLAns = strSQLAns & ", " & .IncotermID
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.ReceiverPort)
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.WeighbridgeDocket)
                strSQLAns = strSQLAns & ", " & .CurrencyID
                strSQLAns = strSQLAns & ", " & .ExchangeRate
                strSQLAns = strSQLAns & ", " & .AllowReceiptByCarton

                ' Only when despatching: this supplies ActualDespatchDate in the slot opened for
                ' it in the column list. The test compares DespatchDate's date part with Today(),
                ' which reads the local machine's clock. A despatch dated today takes the server's
                ' current time through GetDate(). A despatch dated any other day, for example
                ' yesterday, instead takes DateEndofDay of that date, as formatted by Date2SQL.
                If bDespatch Then
                    If .DespatchDate.Date = Today() Then
                        strSQLAns = strSQLAns & ", GetDate() "
                    Else
                        strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Date2SQL(clsCommonFunctions.DateEndofDay(.DespatchDate, typConnection)) ' Sets time to 23:59
                    End If
                End If

                ' The remaining values, from StockReOrderID to MaxNumberUsed, must keep the same
                ' order as the columns named after the conditional ActualDespatchDate column.
                strSQLAns = strSQLAns & ", " & .StockReOrderID
                strSQLAns = strSQLAns & ", " & .WebUserID
                strSQLAns = strSQLAns & ", " & .ManCustAddressFlag
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.ManCustomerName)
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.ManCustomerAddress)
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.ManCustomerContact)
                strSQLAns = strSQLAns & ", " & .TemplateID
                strSQLAns = strSQLAns & ", " & .BoxNumber
                strSQLAns = strSQLAns & ", " & .SourceID
                strSQLAns = strSQLAns & ", " & .ServiceID
                strSQLAns = strSQLAns & ", " & .OrderLinesTypeID
                strSQLAns = strSQLAns & ", " & .FreightCost
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.ExternalConsignmentNo)
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.ExternalID)
                strSQLAns = strSQLAns & ", " & typConnection.dbcConnector.Str2SQL(.CarrierLabelFileName)
                strSQLAns = strSQLAns & ", " & .IsTransfer
                strSQLAns = strSQLAns & ", " & .MaxNumberUsed
                ' This closes the VALUES list. There is no trailing statement separator, so the
                ' text is one complete INSERT that a caller can run or combine with other
                ' statements.
                strSQLAns = strSQLAns & " ) "

            End With

        Catch Exp As Exception
            ' The error goes to the connection's central handler with this method's name and a
            ' Critical message style. It is not thrown again, so the caller still receives a
            ' string.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try

        ' The statement is returned whether or not building finished.
        Return strSQLAns
    End Function

    ''' <summary>
    ''' Looks up a sales order by its order number for the advanced text boxes (iGetDetails). A Code or Description search
    ''' that matches more than one row fills nothing and returns False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String,
                               ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField,
                               ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        ' All of the work is done by clsCommonFunctions.GetDetail, with SalesOrder as the table
        ' and OrderNo passed for both column-name arguments. The ByRef lID, sCode and sDescription
        ' are passed through so GetDetail can fill them, and its Boolean result is returned
        ' unchanged.
        Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "SalesOrder", "OrderNo", "OrderNo", False, "", chlHandler)
    End Function
End Class
