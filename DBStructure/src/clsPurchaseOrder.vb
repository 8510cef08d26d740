' Builds the SQL text for the PurchaseOrder table, and loads and saves purchase orders through the
' connector and error handler held in IConnectionVars. The GetSQL_ builders join column names and
' literal values into insert, update, select and status-update strings. GetPurchaseOrder runs the
' select with a caller's clause and parameters, then hands the first row to Fill_PurchaseOrder.
' UpdatePurchaseOrder runs the update string inside a transaction, then saves lines and answers,
' and for a receipt posts stock for the quantities received since load. After a successful save it
' resets the received-quantity baseline. Each builder that fails returns an EXEC LogCriticalError
' string in place of its command and reports the exception through chlHandler.
Option Strict On

Imports System.Xml.Serialization
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LogSystem
Imports ManageParameters
Imports Microsoft.VisualBasic

Partial Public Class clsPurchaseOrder
    Implements iGetDetails

#Region " Parameter functions "

    ''' <summary>
    ''' Returns the SQL command that inserts a PurchaseOrder record built from the class properties
    ''' </summary>
    ''' <param name="typPurchaseOrder">Entity class containing the values to insert</param>
    ''' <param name="sOrderNo">Order number value to insert, if any</param>
    ''' <returns>String containing the sql INSERT command</returns>
    Public Shared Function GetSQL_Insert_PurchaseOrder(typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As IConnectionVars,
    Optional ByVal sOrderNo As String = "") As String

        ' Stays empty until the With block builds it. If anything throws, the Catch swaps it for
        ' the logging command.
        Dim sSQLCommand As String = ""

        Try
            ' The entity is changed, not only read. BuyExchangeRateOrig and OrigCurrencyID are
            ' overwritten with the current rate and currency, so the caller's object carries these
            ' values after the call. A new order therefore always starts with its original rate
            ' equal to its current one.
            With typPurchaseOrder
                'Buy exchange rate originally set.
                .BuyExchangeRateOrig = .BuyExchangeRate
                .OrigCurrencyID = .CurrencyID
                ' Build the INSERT string
                sSQLCommand = " INSERT INTO [PurchaseOrder] "
                sSQLCommand &= " ( "
                ' The string comparison is true for any non-empty order number. When sOrderNo is
                ' empty, the OrderNo column is left out of the insert entirely.
                If sOrderNo > "" Then
                    sSQLCommand &= "  [OrderNo], "
                End If
                sSQLCommand &= " [BackOrderNo] " '[ID] , NOT inserted here in the general script
                sSQLCommand &= ", [PrincipalID] "
                sSQLCommand &= ", [SupplierID] "
                sSQLCommand &= ", [SupplierManFlag] "
                sSQLCommand &= ", [SupplierName] "
                sSQLCommand &= ", [SupplierAddressID] "
                sSQLCommand &= ", [SupplierSenderReceiverID] "
                sSQLCommand &= ", [SupplierContact] "
                sSQLCommand &= ", [SupplierTelephone] "
                sSQLCommand &= ", [SupplierFax] "
                sSQLCommand &= ", [WarehouseID] "
                sSQLCommand &= ", [ReceiverManFlag] "
                sSQLCommand &= ", [ReceiverName] "
                sSQLCommand &= ", [ReceiverAddressID] "
                sSQLCommand &= ", [ReceiverContact] "
                sSQLCommand &= ", [ReceiverTelephone] "
                sSQLCommand &= ", [OrderDate] "
                sSQLCommand &= ", [DateWanted] "
                sSQLCommand &= ", [AllowEarlyFlag] "
                sSQLCommand &= ", [AllowBackorderFlag] "
                sSQLCommand &= ", [ShipVia] "
                sSQLCommand &= ", [CustomerOrderID] "
                sSQLCommand &= ", [Reference] "
                sSQLCommand &= ", [OrderTypeID] "
                sSQLCommand &= ", [EnteredByID] "
                sSQLCommand &= ", [PrintedFlag] "
                sSQLCommand &= ", [CurrencyID] "
                sSQLCommand &= ", [BuyExchangeRate] "
                sSQLCommand &= ", [BuyExchangeRateOrig] "
                sSQLCommand &= ", OrigCurrencyID "
                sSQLCommand &= ", [StatusID] "
                sSQLCommand &= ", [FinancialStatusID] "
                sSQLCommand &= ", [ETADate] "
                sSQLCommand &= ", [Instructions] "
                sSQLCommand &= ", [OrderNotes] "
                sSQLCommand &= ", [DeliveryDocketNo] "
                sSQLCommand &= ", [ReceiptDate] "
                sSQLCommand &= ", [ReceiptedByID] "
                sSQLCommand &= ", [ReceiptNotes] "
                sSQLCommand &= ", [SubTotal] "
                sSQLCommand &= ", [TotalExtraCharges] "
                sSQLCommand &= ", [Tax] "
                sSQLCommand &= ", [TotalAmount] "
                sSQLCommand &= ", [LocalSubTotal] "
                sSQLCommand &= ", [LocalTotalExtraCharges] "
                sSQLCommand &= ", [LocalTax] "
                sSQLCommand &= ", [LocalTotalAmount] "
                sSQLCommand &= ", [LastUpdatedByID] "
                sSQLCommand &= ", [LastUpdated] "
                sSQLCommand &= ", [ChargeZoneID] "
                sSQLCommand &= ", [OverseasOrder] "
                sSQLCommand &= ", [InvoiceID] "
                sSQLCommand &= ", [MaxNumberUsed] "
                sSQLCommand &= ", [ExtMovementFlag] "
                sSQLCommand &= ", [AuthorisedByID] "
                sSQLCommand &= ", [ExportedDate] "
                sSQLCommand &= ", [CostsNotUpdated] "
                sSQLCommand &= ", [IncotermID] "
                sSQLCommand &= ", [CostPort] "
                sSQLCommand &= ", [PaymentTermsID] "
                sSQLCommand &= ", [SalesOrderID] "
                sSQLCommand &= ", [DateCreated] "
                sSQLCommand &= ", [IsReCalcExchangeRate] "
                sSQLCommand &= ", [ExpectedCartons] "
                sSQLCommand &= ", [AllowReceiptByCarton] "
                sSQLCommand &= ", [TotalCartons] "
                ' The column list and the value list must stay aligned one-for-one. This test must
                ' match the one in the VALUES part, otherwise the insert has more columns than
                ' values.
                If ._IsReceipt Then
                    sSQLCommand &= ", [ActualReceiptDate] "
                End If
                sSQLCommand &= ", [StockReportedFlag] "
                sSQLCommand &= " ) "
                sSQLCommand &= " VALUES "
                sSQLCommand &= " ( "
                ' Same condition as in the column list, so that OrderNo and its value appear or
                ' are left out together. Every value below must follow the column order above.
                If sOrderNo > "" Then
                    sSQLCommand &= typConnection.dbcConnector.Str2SQL(sOrderNo) & "  , "
                End If

                ' Text goes through Str2SQL and dates through Date2SQL. Numeric IDs and amounts
                ' are joined straight into the string by VB's own conversion, with no quoting.
                sSQLCommand &= " " & typConnection.dbcConnector.Str2SQL(.BackOrderNo)
                sSQLCommand &= ", " & .PrincipalID
                sSQLCommand &= ", " & .SupplierID
                ' CInt writes the YesNoType flag as its numeric enum value rather than its name.
                ' The same pattern applies to every flag column in this list.
                sSQLCommand &= ", " & CInt(.SupplierManFlag)
                sSQLCommand &= ", " & typConnection.dbcConnector.Str2SQL(.SupplierName)
                sSQLCommand &= ", " & .SupplierAddressID
                sSQLCommand &= ", " & .SupplierSenderReceiverID
                sSQLCommand &= ", " & typConnection.dbcConnector.Str2SQL(.SupplierContact)
                sSQLCommand &= ", " & typConnection.dbcConnector.Str2SQL(.SupplierTelephone)
                sSQLCommand &= ", " & typConnection.dbcConnector.Str2SQL(.SupplierFax)
                sSQLCommand &= ", " & .WarehouseID
                sSQLCommand &= ", " & CInt(.ReceiverManFlag)
                sSQLCommand &= ", " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
                sSQLCommand &= ", " & .ReceiverAddressID
                sSQLCommand &= ", " & typConnection.dbcConnector.Str2SQL(.ReceiverContact)
                sSQLCommand &= ", " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephone)
                sSQLCommand &= ", " & typConnection.dbcConnector.Date2SQL(.OrderDate)
                sSQLCommand &= ", " & typConnection.dbcConnector.Date2SQL(.DateWanted)
                sSQLCommand &= ", " & CInt(.AllowEarlyFlag)
                sSQLCommand &= ", " & CInt(.AllowBackorderFlag)
                sSQLCommand &= ", " & typConnection.dbcConnector.Str2SQL(.ShipVia)
                sSQLCommand &= ", " & .CustomerOrderID
                sSQLCommand &= ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQLCommand &= ", " & .OrderTypeID
                sSQLCommand &= ", " & .EnteredByID
                sSQLCommand &= ", " & CInt(.PrintedFlag)
                sSQLCommand &= ", " & .CurrencyID
                sSQLCommand &= ", " & .BuyExchangeRate
                sSQLCommand &= ", " & .BuyExchangeRateOrig
                sSQLCommand &= ", " & .OrigCurrencyID
                sSQLCommand &= ", " & .StatusID
                sSQLCommand &= ", " & .FinancialStatusID
                sSQLCommand &= ", " & typConnection.dbcConnector.Date2SQL(.ETADate)
                sSQLCommand &= ", " & typConnection.dbcConnector.Str2SQL(.Instructions)
                sSQLCommand &= ", " & typConnection.dbcConnector.Str2SQL(.OrderNotes)
                sSQLCommand &= ", " & typConnection.dbcConnector.Str2SQL(.DeliveryDocketNo)
                sSQLCommand &= ", " & typConnection.dbcConnector.Date2SQL(.ReceiptDate)
                sSQLCommand &= ", " & .ReceiptedByID
                sSQLCommand &= ", " & typConnection.dbcConnector.Str2SQL(.ReceiptNotes)
                sSQLCommand &= ", " & .SubTotal
                sSQLCommand &= ", " & .TotalExtraCharges
                sSQLCommand &= ", " & .Tax
                sSQLCommand &= ", " & .TotalAmount
                sSQLCommand &= ", " & .LocalSubTotal
                sSQLCommand &= ", " & .LocalTotalExtraCharges
                sSQLCommand &= ", " & .LocalTax
                sSQLCommand &= ", " & .LocalTotalAmount
                sSQLCommand &= ", " & .LastUpdatedByID
                ' LastUpdated takes the database server's current time here, whatever the entity
                ' holds. The update builder, by contrast, writes the entity's LastUpdated.
                sSQLCommand &= ", Getdate() "
                sSQLCommand &= ", " & .ChargeZoneID
                sSQLCommand &= ", " & CInt(.OverseasOrder)
                sSQLCommand &= ", " & .InvoiceID
                sSQLCommand &= ", " & .MaxNumberUsed
                sSQLCommand &= ", " & CInt(.ExtMovementFlag)
                sSQLCommand &= ", " & .AuthorisedByID
                sSQLCommand &= ", " & typConnection.dbcConnector.Date2SQL(.ExportedDate)
                sSQLCommand &= ", " & CInt(.CostsNotUpdated)
                sSQLCommand &= ", " & .IncotermID
                sSQLCommand &= ", " & typConnection.dbcConnector.Str2SQL(.CostPort)
                sSQLCommand &= ", " & .PaymentTermsID
                sSQLCommand &= ", " & .SalesOrderID
                ' DateCreated is always the server time of the insert; the entity's DateCreated is
                ' not used.
                sSQLCommand &= ", GETDATE()"
                sSQLCommand &= ", " & .IsReCalcExchangeRate
                sSQLCommand &= ", " & .ExpectedCartons
                sSQLCommand &= ", " & CInt(.AllowReceiptByCarton)
                sSQLCommand &= ", " & .TotalCartons
                ' This is the value for ActualReceiptDate, present only for receipts. If
                ' ReceiptDate falls on today by the client's clock, the server's current time is
                ' stored. For any other day, the value clsCommonFunctions.DateEndofDay gives for
                ' that date is stored instead.
                If ._IsReceipt Then
                    If (.ReceiptDate.Date = Today) Then
                        sSQLCommand &= ", GetDate() "
                    Else
                        sSQLCommand &= ", " & typConnection.dbcConnector.Date2SQL(clsCommonFunctions.DateEndofDay(.ReceiptDate, typConnection))
                    End If
                End If
                sSQLCommand &= ", " & CInt(.StockReportedFlag)
                sSQLCommand &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets back a command that executes LogCriticalError with this
            ' method's name. Running it therefore logs the failure rather than inserting an order.
            sSQLCommand = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            ' The exception is also reported to the user through the handler as critical.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLCommand
    End Function

    ''' <summary>
    ''' Returns the SQL command that updates a PurchaseOrder record from the class properties
    ''' </summary>
    ''' <param name="typPurchaseOrder">Entity class containing the values to update</param>
    ''' <returns>String containing the sql UPDATE command</returns>
    Public Shared Function GetSQL_Update_PurchaseOrder(typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As IConnectionVars) As String

        Dim sSQLCommand As String = ""

        Try
            ' The original rate and currency are filled only while either one is still zero; once
            ' both are set, later updates keep them. Example: Orig is 0 and the rate is 1.25, so
            ' Orig becomes 1.25. On a later update with the rate at 1.30, Orig stays 1.25. The
            ' entity is changed in place.
            With typPurchaseOrder
                'Buy exchange rate originally set.
                If .BuyExchangeRateOrig = 0 Or .OrigCurrencyID = 0 Then
                    .BuyExchangeRateOrig = .BuyExchangeRate
                    .OrigCurrencyID = .CurrencyID
                End If
                ' Build the UPDATE string
                sSQLCommand = " UPDATE [PurchaseOrder] "
                sSQLCommand &= " SET "
                ' Unlike the insert, OrderNo is always written, taken from the entity.
                sSQLCommand &= " [OrderNo] = " & typConnection.dbcConnector.Str2SQL(.OrderNo)
                sSQLCommand &= ", [BackOrderNo] = " & typConnection.dbcConnector.Str2SQL(.BackOrderNo)
                sSQLCommand &= ", [PrincipalID] = " & .PrincipalID
                sSQLCommand &= ", [SupplierID] = " & .SupplierID
                sSQLCommand &= ", [SupplierManFlag] = " & CInt(.SupplierManFlag)
                sSQLCommand &= ", [SupplierName] = " & typConnection.dbcConnector.Str2SQL(.SupplierName)
                sSQLCommand &= ", [SupplierAddressID] = " & .SupplierAddressID
                sSQLCommand &= ", [SupplierSenderReceiverID] = " & .SupplierSenderReceiverID
                sSQLCommand &= ", [SupplierContact] = " & typConnection.dbcConnector.Str2SQL(.SupplierContact)
                sSQLCommand &= ", [SupplierTelephone] = " & typConnection.dbcConnector.Str2SQL(.SupplierTelephone)
                sSQLCommand &= ", [SupplierFax] = " & typConnection.dbcConnector.Str2SQL(.SupplierFax)
                sSQLCommand &= ", [WarehouseID] = " & .WarehouseID
                sSQLCommand &= ", [ReceiverManFlag] = " & CInt(.ReceiverManFlag)
                sSQLCommand &= ", [ReceiverName] = " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
                sSQLCommand &= ", [ReceiverAddressID] = " & .ReceiverAddressID
                sSQLCommand &= ", [ReceiverContact] = " & typConnection.dbcConnector.Str2SQL(.ReceiverContact)
                sSQLCommand &= ", [ReceiverTelephone] = " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephone)
                sSQLCommand &= ", [OrderDate] = " & typConnection.dbcConnector.Date2SQL(.OrderDate)
                sSQLCommand &= ", [DateWanted] = " & typConnection.dbcConnector.Date2SQL(.DateWanted)
                sSQLCommand &= ", [AllowEarlyFlag] = " & CInt(.AllowEarlyFlag)
                sSQLCommand &= ", [AllowBackorderFlag] = " & CInt(.AllowBackorderFlag)
                sSQLCommand &= ", [ShipVia] = " & typConnection.dbcConnector.Str2SQL(.ShipVia)
                sSQLCommand &= ", [CustomerOrderID] = " & .CustomerOrderID
                sSQLCommand &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQLCommand &= ", [OrderTypeID] = " & .OrderTypeID
                sSQLCommand &= ", [EnteredByID] = " & .EnteredByID
                sSQLCommand &= ", [PrintedFlag] = " & CInt(.PrintedFlag)
                sSQLCommand &= ", [CurrencyID] = " & .CurrencyID
                sSQLCommand &= ", [BuyExchangeRate] = " & .BuyExchangeRate
                sSQLCommand &= ", [BuyExchangeRateOrig] = " & .BuyExchangeRateOrig
                sSQLCommand &= ", OrigCurrencyID = " & .OrigCurrencyID
                sSQLCommand &= ", [StatusID] = " & .StatusID
                sSQLCommand &= ", [FinancialStatusID] = " & .FinancialStatusID
                sSQLCommand &= ", [ETADate] = " & typConnection.dbcConnector.Date2SQL(.ETADate)
                sSQLCommand &= ", [Instructions] = " & typConnection.dbcConnector.Str2SQL(.Instructions)
                sSQLCommand &= ", [OrderNotes] = " & typConnection.dbcConnector.Str2SQL(.OrderNotes)
                sSQLCommand &= ", [DeliveryDocketNo] = " & typConnection.dbcConnector.Str2SQL(.DeliveryDocketNo)
                sSQLCommand &= ", [ReceiptDate] = " & typConnection.dbcConnector.Date2SQL(.ReceiptDate)
                sSQLCommand &= ", [ReceiptedByID] = " & .ReceiptedByID
                sSQLCommand &= ", [ReceiptNotes] = " & typConnection.dbcConnector.Str2SQL(.ReceiptNotes)
                sSQLCommand &= ", [SubTotal] = " & .SubTotal
                sSQLCommand &= ", [TotalExtraCharges] = " & .TotalExtraCharges
                sSQLCommand &= ", [Tax] = " & .Tax
                sSQLCommand &= ", [TotalAmount] = " & .TotalAmount
                sSQLCommand &= ", [LocalSubTotal] = " & .LocalSubTotal
                sSQLCommand &= ", [LocalTotalExtraCharges] = " & .LocalTotalExtraCharges
                sSQLCommand &= ", [LocalTax] = " & .LocalTax
                sSQLCommand &= ", [LocalTotalAmount] = " & .LocalTotalAmount
                sSQLCommand &= ", [LastUpdatedByID] = " & .LastUpdatedByID
                ' LastUpdated comes from the entity, not from the server clock. The caller is
                ' responsible for setting it before saving.
                sSQLCommand &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQLCommand &= ", [ChargeZoneID] = " & .ChargeZoneID
                sSQLCommand &= ", [OverseasOrder] = " & CInt(.OverseasOrder)
                sSQLCommand &= ", [InvoiceID] = " & .InvoiceID
                sSQLCommand &= ", [MaxNumberUsed] = " & .MaxNumberUsed
                sSQLCommand &= ", [ExtMovementFlag] = " & CInt(.ExtMovementFlag)
                sSQLCommand &= ", [AuthorisedByID] = " & .AuthorisedByID
                ' ExportedDate is not among the columns set by this statement, so an update keeps
                ' whatever value the row already holds.
                sSQLCommand &= ", [CostsNotUpdated] = " & CInt(.CostsNotUpdated)
                sSQLCommand &= ", [IncotermID] = " & .IncotermID
                sSQLCommand &= ", [CostPort] = " & typConnection.dbcConnector.Str2SQL(.CostPort)
                sSQLCommand &= ", [PaymentTermsID] = " & .PaymentTermsID
                sSQLCommand &= ", [SalesOrderID] = " & .SalesOrderID
                ' DateCreated is written back from the entity. An order loaded through
                ' Fill_PurchaseOrder therefore keeps its stored creation date.
                sSQLCommand &= ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQLCommand &= ", [IsReCalcExchangeRate] = " & .IsReCalcExchangeRate
                sSQLCommand &= ", [ExpectedCartons] = " & .ExpectedCartons
                sSQLCommand &= ", [AllowReceiptByCarton] = " & CInt(.AllowReceiptByCarton)
                sSQLCommand &= ", [TotalCartons] = " & .TotalCartons
                ' For a receipt, ActualReceiptDate follows the same rule as the insert: server
                ' time when ReceiptDate is today, otherwise that day's end-of-day value. A
                ' non-receipt update leaves the column as stored.
                If ._IsReceipt Then
                    If (.ReceiptDate.Date = Today) Then
                        sSQLCommand &= ", [ActualReceiptDate] = GetDate() "
                    Else
                        sSQLCommand &= ", [ActualReceiptDate] = " & typConnection.dbcConnector.Date2SQL(clsCommonFunctions.DateEndofDay((.ReceiptDate), typConnection))
                    End If
                End If
                sSQLCommand &= ", [StockReportedFlag] = " & CInt(.StockReportedFlag)

                ' Build WHERE Clause
                sSQLCommand &= " WHERE "
                ' Only the row whose ID equals the entity's ID is changed. An entity still at ID 0
                ' targets ID 0.
                sSQLCommand &= " [ID] "
                sSQLCommand &= " = "
                sSQLCommand &= .ID
            End With
        Catch ex As Exception
            ' Failure path: return the logging command and report the exception, as in the insert
            ' builder.
            sSQLCommand = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLCommand
    End Function

    ''' <summary>
    ''' Returns a string containing the SQL command to query PurchaseOrder table
    ''' </summary>
    ''' <returns>String containing the sql SELECT command</returns>
    Public Shared Function GetSQL_PurchaseOrder(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQLCommand As String = ""

        Try
            ' Build the SELECT string
            sSQLCommand = " SELECT "
            ' Fill_PurchaseOrder reads columns by name, so the order of this list does not matter
            ' to it. It does matter to any caller that reads by position.
            sSQLCommand &= "  [ID] "
            sSQLCommand &= ", [OrderNo] "
            sSQLCommand &= ", [BackOrderNo] "
            sSQLCommand &= ", [PrincipalID] "
            sSQLCommand &= ", [SupplierID] "
            sSQLCommand &= ", [SupplierManFlag] "
            sSQLCommand &= ", [SupplierName] "
            sSQLCommand &= ", [SupplierAddressID] "
            sSQLCommand &= ", [SupplierSenderReceiverID] "
            sSQLCommand &= ", [SupplierContact] "
            sSQLCommand &= ", [SupplierTelephone] "
            sSQLCommand &= ", [SupplierFax] "
            sSQLCommand &= ", [WarehouseID] "
            sSQLCommand &= ", [ReceiverManFlag] "
            sSQLCommand &= ", [ReceiverName] "
            sSQLCommand &= ", [ReceiverAddressID] "
            sSQLCommand &= ", [ReceiverContact] "
            sSQLCommand &= ", [ReceiverTelephone] "
            sSQLCommand &= ", [OrderDate] "
            sSQLCommand &= ", [DateWanted] "
            sSQLCommand &= ", [AllowEarlyFlag] "
            sSQLCommand &= ", [AllowBackorderFlag] "
            sSQLCommand &= ", [ShipVia] "
            sSQLCommand &= ", [CustomerOrderID] "
            sSQLCommand &= ", [Reference] "
            sSQLCommand &= ", [OrderTypeID] "
            sSQLCommand &= ", [EnteredByID] "
            sSQLCommand &= ", [PrintedFlag] "
            sSQLCommand &= ", [CurrencyID] "
            sSQLCommand &= ", [BuyExchangeRate] "
            sSQLCommand &= ", [BuyExchangeRateOrig] "
            sSQLCommand &= ", [OrigCurrencyID] "
            sSQLCommand &= ", [StatusID] "
            sSQLCommand &= ", [FinancialStatusID] "
            sSQLCommand &= ", [ETADate] "
            sSQLCommand &= ", [Instructions] "
            sSQLCommand &= ", [OrderNotes] "
            sSQLCommand &= ", [DeliveryDocketNo] "
            sSQLCommand &= ", [ReceiptDate] "
            sSQLCommand &= ", [ReceiptedByID] "
            sSQLCommand &= ", [ReceiptNotes] "
            sSQLCommand &= ", [SubTotal] "
            sSQLCommand &= ", [TotalExtraCharges] "
            sSQLCommand &= ", [Tax] "
            sSQLCommand &= ", [TotalAmount] "
            sSQLCommand &= ", [LocalSubTotal] "
            sSQLCommand &= ", [LocalTotalExtraCharges] "
            sSQLCommand &= ", [LocalTax] "
            sSQLCommand &= ", [LocalTotalAmount] "
            sSQLCommand &= ", [LastUpdatedByID] "
            sSQLCommand &= ", [LastUpdated] "
            sSQLCommand &= ", [ChargeZoneID] "
            sSQLCommand &= ", [OverseasOrder] "
            sSQLCommand &= ", [InvoiceID] "
            sSQLCommand &= ", [MaxNumberUsed] "
            sSQLCommand &= ", [ExtMovementFlag] "
            sSQLCommand &= ", [AuthorisedByID] "
            sSQLCommand &= ", [ExportedDate] "
            sSQLCommand &= ", [CostsNotUpdated] "
            sSQLCommand &= ", [IncotermID] "
            sSQLCommand &= ", [CostPort] "
            sSQLCommand &= ", [PaymentTermsID] "
            sSQLCommand &= ", [SalesOrderID] "
            sSQLCommand &= ", [DateCreated] "
            sSQLCommand &= ", [IsRecalcExchangeRate] "
            sSQLCommand &= ", [ExpectedCartons] "
            sSQLCommand &= ", [AllowReceiptByCarton] "
            sSQLCommand &= ", [TotalCartons] "
            ' ActualReceiptDate is always selected, although the insert supplies it only for
            ' receipts.
            sSQLCommand &= ", [ActualReceiptDate] "
            sSQLCommand &= ", [StockReportedFlag] "
            sSQLCommand &= " FROM [PurchaseOrder] "
            ' sCondition is appended verbatim after FROM, so it must carry its own keyword, e.g. "
            ' WHERE [ID] = @ID". Any @ names in it must be supplied as parameters by whoever runs
            ' the query. An empty condition selects every order.
            sSQLCommand &= sCondition
        Catch ex As Exception
            ' Failure path: return the logging command and report the exception.
            sSQLCommand = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLCommand

    End Function
    ''' <summary>
    ''' Builds a guarded status change that only takes effect while the row still holds the expected
    ''' status. Example: ID 42, new status 3, existing 2 gives "UPDATE PurchaseOrder SET
    ''' FinancialStatusID = 3 WHERE ID = 42 AND FinancialStatusID = 2". If the stored status is no
    ''' longer 2, no row is changed.
    ''' </summary>
    Public Shared Function GetSQL_Update_PurchaseOrderFinStatus(ByVal lPurchaseOrderID As Int64, ByVal lStatusID As Int64, ByVal lExistStatusID As Int64, ByVal typConnection As IConnectionVars) As String

        Dim sSQLCommand As String = ""

        Try
            ' Build the UPDATE string
            sSQLCommand = "UPDATE PurchaseOrder SET FinancialStatusID = " & lStatusID
            sSQLCommand &= " WHERE ID = " & lPurchaseOrderID
            ' This condition makes the change conditional on the current stored value rather than
            ' unconditional.
            sSQLCommand &= " AND FinancialStatusID = " & lExistStatusID

        Catch ex As Exception
            ' Failure path: return the logging command and report the exception.
            sSQLCommand = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLCommand

    End Function


#End Region

#Region "Get / Update"

    ''' <summary>
    ''' The first order sSearchClause (its own WHERE) selects; a blank order (ID 0) when none does.
    ''' </summary>
    Public Shared Function GetPurchaseOrder(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars, Optional ByVal htParameters As Hashtable = Nothing) As cls_PurchaseOrder
        ' A fresh entity is created up front, so callers always get an object back. On an error or
        ' an empty result its ID keeps its default, which callers test as 0.
        Dim typPurchaseOrder As New cls_PurchaseOrder
        Try
            ' The clause becomes the tail of GetSQL_PurchaseOrder's select. htParameters is passed
            ' to GetDataSet to supply the @ placeholders used in the clause.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_PurchaseOrder(typConnection, sSearchClause), "Table", htParameters)
            ' DatasetIsEmpty has three outcomes. _Error reports the connector's stored exception.
            ' _False means rows came back, and the first one is loaded. _True, no rows, falls
            ' through and returns the blank entity.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    ' Only the first row is used. If the clause matches several orders and sets no
                    ' ORDER BY, which one is loaded is up to the database.
                    Fill_PurchaseOrder(typPurchaseOrder, dtsDataset.Tables(0).Rows(0))
            End Select
        Catch ex As Exception
            ' An exception is reported and the entity, possibly partly filled, is still returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPurchaseOrder
    End Function

    ''' <summary>The order with this ID; unless bHeaderOnly with its lines (without batch lines).</summary>
    Public Shared Function GetPurchaseOrder(ByVal lPurchaseOrderID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_PurchaseOrder
        ' The ID goes in as the @ID parameter rather than being joined into the text.
        Dim typPurchaseOrder As cls_PurchaseOrder = GetPurchaseOrder(" WHERE [ID] = @ID", typConnection, New Hashtable From {{"@ID", lPurchaseOrderID}})
        ' Lines are loaded only for an order that was found (ID above zero) and only when the
        ' caller wants more than the header.
        If Not bHeaderOnly AndAlso typPurchaseOrder.ID > 0 Then clsPurchaseOrderLine.PopulatePurchaseOrderLines(typPurchaseOrder, typConnection, True)
        Return typPurchaseOrder
    End Function

    ''' <summary>
    ''' The order with its lines and their batch lines; with bIncludeAnswers each batch line also
    ''' holds its receipt answers (which SavePurchaseOrderAnswers writes back).
    ''' </summary>
    Public Shared Function GetPurchaseOrderDetails(ByVal lPurchaseOrderID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bIncludeAnswers As Boolean = False) As cls_PurchaseOrder
        ' Loads the header first through the clause overload; ID 0 afterwards means no order was
        ' found.
        Dim typPurchaseOrder As cls_PurchaseOrder = GetPurchaseOrder(" WHERE [ID] = @ID", typConnection, New Hashtable From {{"@ID", lPurchaseOrderID}})
        Try
            ' A missing order returns the blank entity at once, skipping lines and answers.
            If typPurchaseOrder.ID = 0 Then Return typPurchaseOrder
            ' Passes False here where the ID overload passes True. This is the call that yields
            ' the lines with their batch lines.
            clsPurchaseOrderLine.PopulatePurchaseOrderLines(typPurchaseOrder, typConnection, False)
            If bIncludeAnswers Then
                ' One query fetches every answer for the order. They are then split per batch line
                ' in memory through the DataView, avoiding a query per batch line.
                Dim dtvAnswers As New DataView(typConnection.dbcConnector.GetDataSet(clsPurchaseOrderAnswer.GetSQL_PurchaseOrderAnswer(typConnection, " WHERE [PurchaseOrderID] = @PurchaseOrderID"), "Table", New Hashtable From {{"@PurchaseOrderID", lPurchaseOrderID}}).Tables(0))
                For Each typLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
                    For Each typBatch As cls_PurchaseOrderBatchDetail In typLine.BatchDetailLines
                        ' Resetting RowFilter for each batch line narrows the view to that line's
                        ' answers. Count and the row index below refer to the filtered rows only.
                        dtvAnswers.RowFilter = "PurchaseOrderBatchDetailID = " & typBatch.ID
                        ' When a batch line has no answers, Count is 0, the loop runs from 0 to
                        ' -1, and nothing is added.
                        For iRow As Integer = 0 To dtvAnswers.Count - 1
                            typBatch.PurchaseOrderAnswers.Add(clsPurchaseOrderAnswer.Populate_PurchaseOrderAnswer(dtvAnswers, typConnection, iRow))
                        Next
                    Next
                Next
            End If
        Catch ex As Exception
            ' An error after the header loads is reported, and the order comes back with whatever
            ' lines and answers were loaded before it.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPurchaseOrder
    End Function

    ''' <summary>
    ''' Saves the order as one unit of work: the header, then (unless bFinancialOnly) its lines and
    ''' batch lines and the batch lines' answers; for a receipt (_IsReceipt) the quantities received
    ''' since the order was loaded go into stock (stock transactions, clsProductWarehouseBatchBin).
    ''' It begins and commits its own transaction unless bWithinTxn. False on any failure.
    ''' </summary>
    Public Shared Function UpdatePurchaseOrder(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal bFinancialOnly As Boolean, ByVal typConnection As IConnectionVars,
                                               Optional ByVal bWithinTxn As Boolean = False) As Boolean
        ' Starts as failure; each step below runs only while this is still True.
        Dim bSave As Boolean = False
        Try
            ' With bWithinTxn the caller owns the transaction. This method then neither begins,
            ' commits nor rolls back, so the caller has to act on a False result itself.
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()
            ' The header update runs inside the open transaction, and its success decides whether
            ' anything else is attempted.
            bSave = typConnection.dbcConnector.ExecTransaction(GetSQL_Update_PurchaseOrder(typPurchaseOrder, typConnection))
            ' Lines and then answers are saved only when the previous step succeeded and the save
            ' is not financial-only. The receipt posting below does not test bFinancialOnly.
            If bSave AndAlso Not bFinancialOnly Then bSave = clsPurchaseOrderLine.SavePurchaseOrderLines(typPurchaseOrder, typConnection)
            If bSave AndAlso Not bFinancialOnly Then bSave = clsPurchaseOrderAnswer.SavePurchaseOrderAnswers(typPurchaseOrder, typConnection)

            ' Stock is posted only for a receipt. Each batch line posts only the change since the
            ' order was loaded or last saved.
            If bSave AndAlso typPurchaseOrder._IsReceipt Then
                Dim lstTransactions As New List(Of cls_WMS_StockTransaction)
                For Each typLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
                    For Each typBatch As cls_PurchaseOrderBatchDetail In typLine.BatchDetailLines
                        ' The delta is measured against the baseline taken at load. Example: a
                        ' baseline of 10 and 25 now posts 15. A reduction from 25 to 20 posts -5,
                        ' taking stock back out.
                        Dim dQtyReceived As Double = typBatch.QtyReceived - typBatch._OrigQtyReceived
                        ' Batch lines with no change since the baseline produce no transaction.
                        If dQtyReceived = 0 Then Continue For
                        ' Qty is the delta scaled by the line's _UOMConvQty, with 0 treated as 1,
                        ' while TransactionQty keeps the delta in the order's unit. Example: 15
                        ' received at a conversion of 12 gives Qty 180 and TransactionQty 15.
                        lstTransactions.Add(New cls_WMS_StockTransaction With {
                            .PrincipalID = typPurchaseOrder.PrincipalID, .ProductID = typLine.ProductID, .WarehouseID = typPurchaseOrder.WarehouseID,
                            .BinLocationID = typBatch.BinLocationID, .Serial_Batch = typBatch.SerialBatch, .GradeID = typBatch.GradeID,
                            .UseByDate = typBatch.UseByDate, .MfgDate = typBatch.MfgDate,
                            .Qty = CDec(dQtyReceived * If(typLine._UOMConvQty = 0, 1D, typLine._UOMConvQty)), .TransactionQty = dQtyReceived,
                            .TransactionDate = Now, .DocumentDate = typPurchaseOrder.ReceiptDate, .TransactionType = StockTransType.PO,
                            .ReferenceID = typPurchaseOrder.ID, .UserID = typConnection.chlHandler.UserID, .UOMID = typLine.ProductUOMID})
                    Next
                Next
                ' When nothing changed, both stock calls are skipped and bSave stays True.
                If lstTransactions.Count > 0 Then
                    ' The transactions are inserted first; stock levels are updated from the same
                    ' list only if that insert succeeds.
                    bSave = clsStockTransaction.InsertStockTransactions(lstTransactions, typConnection)
                    If bSave Then bSave = clsProductWarehouseBatchBin.UpdateStockLevels(lstTransactions, typConnection, False, False, False)
                End If
            End If

            ' Only an owned transaction is finished here. A successful save becomes a commit whose
            ' result replaces bSave. Any failure rolls back and reports the connector's stored
            ' error, if it has one.
            If Not bWithinTxn Then
                If bSave Then bSave = typConnection.dbcConnector.CommitTransaction()
                If Not bSave Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If
            ' The baseline moves up to the saved quantities only after success, so a failed save
            ' posts the same deltas again on retry. With bWithinTxn this happens before the caller
            ' commits. If the caller then rolls back, the baseline already matches quantities that
            ' were never stored.
            If bSave Then
                For Each typLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
                    For Each typBatch As cls_PurchaseOrderBatchDetail In typLine.BatchDetailLines
                        typBatch._OrigQtyReceived = typBatch.QtyReceived
                    Next
                Next
            End If
        Catch ex As Exception
            ' Rolls back only a transaction this method began; a caller's transaction is left for
            ' the caller.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Any exception turns the result into failure, even if some steps had already
            ' succeeded.
            bSave = False
        End Try
        Return bSave
    End Function

#End Region

    ''' <summary>
    ''' Fills the cls_PurchaseOrder from the row, column by column: each column the row holds and that is not
    ''' empty fills the member of its name, or the member of its name with a leading underscore
    ''' (a looked-up column); the other members keep their values.
    ''' </summary>
    Private Shared Sub Fill_PurchaseOrder(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal row As DataRow)
        ' Every assignment is guarded, so a row from a narrower or wider query fills only the
        ' members it has columns for. Example: a row from GetSQL_PurchaseOrder has no IsReceipt,
        ' AutoPrintInstruction or CreateBackOrder columns, so those underscore members keep their
        ' current values.
        With typPurchaseOrder
            If clsCustomerOrderLine.HasValue(row, "ID") Then .ID = CLng(row("ID"))
            If clsCustomerOrderLine.HasValue(row, "OrderNo") Then .OrderNo = row("OrderNo").ToString
            ' _IsReceipt is set only from rows that carry an IsReceipt column. Loading through
            ' GetSQL_PurchaseOrder leaves it as it was, and it decides whether saves write
            ' ActualReceiptDate and post stock.
            If clsCustomerOrderLine.HasValue(row, "IsReceipt") Then ._IsReceipt = CBool(row("IsReceipt"))
            If clsCustomerOrderLine.HasValue(row, "SupplierSenderReceiverID") Then .SupplierSenderReceiverID = CLng(row("SupplierSenderReceiverID"))
            If clsCustomerOrderLine.HasValue(row, "SupplierID") Then .SupplierID = CLng(row("SupplierID"))
            If clsCustomerOrderLine.HasValue(row, "OrderTypeID") Then .OrderTypeID = CLng(row("OrderTypeID"))
            If clsCustomerOrderLine.HasValue(row, "BackOrderNo") Then .BackOrderNo = row("BackOrderNo").ToString
            If clsCustomerOrderLine.HasValue(row, "CurrencyID") Then .CurrencyID = CLng(row("CurrencyID"))
            If clsCustomerOrderLine.HasValue(row, "SupplierName") Then .SupplierName = row("SupplierName").ToString
            If clsCustomerOrderLine.HasValue(row, "ReceiverName") Then .ReceiverName = row("ReceiverName").ToString
            ' Flags are read as text and passed through Val before becoming a YesNoType. "1" gives
            ' 1, and text that does not start with a number gives 0.
            If clsCustomerOrderLine.HasValue(row, "PrintedFlag") Then .PrintedFlag = CType(CInt(Val(row("PrintedFlag").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "EnteredByID") Then .EnteredByID = CLng(row("EnteredByID"))
            If clsCustomerOrderLine.HasValue(row, "OrderDate") Then .OrderDate = CDate(row("OrderDate"))
            If clsCustomerOrderLine.HasValue(row, "SupplierContact") Then .SupplierContact = row("SupplierContact").ToString
            If clsCustomerOrderLine.HasValue(row, "SupplierTelephone") Then .SupplierTelephone = row("SupplierTelephone").ToString
            If clsCustomerOrderLine.HasValue(row, "SupplierFax") Then .SupplierFax = row("SupplierFax").ToString
            If clsCustomerOrderLine.HasValue(row, "ReceiverContact") Then .ReceiverContact = row("ReceiverContact").ToString
            If clsCustomerOrderLine.HasValue(row, "DateWanted") Then .DateWanted = CDate(row("DateWanted"))
            If clsCustomerOrderLine.HasValue(row, "Reference") Then .Reference = row("Reference").ToString
            If clsCustomerOrderLine.HasValue(row, "DeliveryDocketNo") Then .DeliveryDocketNo = row("DeliveryDocketNo").ToString
            If clsCustomerOrderLine.HasValue(row, "AuthorisedByID") Then .AuthorisedByID = CLng(row("AuthorisedByID"))
            If clsCustomerOrderLine.HasValue(row, "Instructions") Then .Instructions = row("Instructions").ToString
            If clsCustomerOrderLine.HasValue(row, "AutoPrintInstruction1") Then ._AutoPrintInstruction1 = row("AutoPrintInstruction1").ToString
            If clsCustomerOrderLine.HasValue(row, "AutoPrintInstruction2") Then ._AutoPrintInstruction2 = row("AutoPrintInstruction2").ToString
            If clsCustomerOrderLine.HasValue(row, "SubTotal") Then .SubTotal = CDec(row("SubTotal"))
            If clsCustomerOrderLine.HasValue(row, "TotalExtraCharges") Then .TotalExtraCharges = CDbl(row("TotalExtraCharges"))
            If clsCustomerOrderLine.HasValue(row, "Tax") Then .Tax = CDbl(row("Tax"))
            If clsCustomerOrderLine.HasValue(row, "TotalAmount") Then .TotalAmount = CDbl(row("TotalAmount"))
            If clsCustomerOrderLine.HasValue(row, "OrderNotes") Then .OrderNotes = row("OrderNotes").ToString
            If clsCustomerOrderLine.HasValue(row, "SalesOrderID") Then .SalesOrderID = CLng(row("SalesOrderID"))
            If clsCustomerOrderLine.HasValue(row, "AllowBackorderFlag") Then .AllowBackorderFlag = CType(CInt(Val(row("AllowBackorderFlag").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "PrincipalID") Then .PrincipalID = CLng(row("PrincipalID"))
            If clsCustomerOrderLine.HasValue(row, "WarehouseID") Then .WarehouseID = CLng(row("WarehouseID"))
            If clsCustomerOrderLine.HasValue(row, "StatusID") Then .StatusID = CLng(row("StatusID"))
            ' ReceiptDate drives the ActualReceiptDate choice in both builders; when the column is
            ' empty, the member keeps its default.
            If clsCustomerOrderLine.HasValue(row, "ReceiptDate") Then .ReceiptDate = CDate(row("ReceiptDate"))
            If clsCustomerOrderLine.HasValue(row, "ReceiptedByID") Then .ReceiptedByID = CLng(row("ReceiptedByID"))
            If clsCustomerOrderLine.HasValue(row, "LastUpdatedByID") Then .LastUpdatedByID = CLng(row("LastUpdatedByID"))
            If clsCustomerOrderLine.HasValue(row, "LastUpdated") Then .LastUpdated = CDate(row("LastUpdated"))
            ' For orders saved without a receipt this column can be empty, in which case
            ' ActualReceiptDate keeps its current value.
            If clsCustomerOrderLine.HasValue(row, "ActualReceiptDate") Then .ActualReceiptDate = CDate(row("ActualReceiptDate"))
            If clsCustomerOrderLine.HasValue(row, "ReceiptNotes") Then .ReceiptNotes = row("ReceiptNotes").ToString
            If clsCustomerOrderLine.HasValue(row, "CreateBackOrder") Then ._CreateBackOrder = CBool(row("CreateBackOrder"))
            If clsCustomerOrderLine.HasValue(row, "IncotermID") Then .IncotermID = CLng(row("IncotermID"))
            ' Both the original and the current rate are loaded. The update builder then keeps the
            ' original as long as it and OrigCurrencyID are non-zero.
            If clsCustomerOrderLine.HasValue(row, "BuyExchangeRateOrig") Then .BuyExchangeRateOrig = CDbl(row("BuyExchangeRateOrig"))
            If clsCustomerOrderLine.HasValue(row, "BuyExchangeRate") Then .BuyExchangeRate = CDbl(row("BuyExchangeRate"))
            If clsCustomerOrderLine.HasValue(row, "OrigCurrencyID") Then .OrigCurrencyID = CLng(row("OrigCurrencyID"))
            If clsCustomerOrderLine.HasValue(row, "SupplierManFlag") Then .SupplierManFlag = CType(CInt(Val(row("SupplierManFlag").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "SupplierAddressID") Then .SupplierAddressID = CLng(row("SupplierAddressID"))
            If clsCustomerOrderLine.HasValue(row, "ReceiverManFlag") Then .ReceiverManFlag = CType(CInt(Val(row("ReceiverManFlag").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "ReceiverAddressID") Then .ReceiverAddressID = CLng(row("ReceiverAddressID"))
            If clsCustomerOrderLine.HasValue(row, "ReceiverTelephone") Then .ReceiverTelephone = row("ReceiverTelephone").ToString
            If clsCustomerOrderLine.HasValue(row, "AllowEarlyFlag") Then .AllowEarlyFlag = CType(CInt(Val(row("AllowEarlyFlag").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "ShipVia") Then .ShipVia = row("ShipVia").ToString
            If clsCustomerOrderLine.HasValue(row, "CustomerOrderID") Then .CustomerOrderID = CLng(row("CustomerOrderID"))
            If clsCustomerOrderLine.HasValue(row, "FinancialStatusID") Then .FinancialStatusID = CLng(row("FinancialStatusID"))
            If clsCustomerOrderLine.HasValue(row, "ETADate") Then .ETADate = CDate(row("ETADate"))
            If clsCustomerOrderLine.HasValue(row, "LocalSubTotal") Then .LocalSubTotal = CDbl(row("LocalSubTotal"))
            If clsCustomerOrderLine.HasValue(row, "LocalTotalExtraCharges") Then .LocalTotalExtraCharges = CDbl(row("LocalTotalExtraCharges"))
            If clsCustomerOrderLine.HasValue(row, "LocalTax") Then .LocalTax = CDbl(row("LocalTax"))
            If clsCustomerOrderLine.HasValue(row, "LocalTotalAmount") Then .LocalTotalAmount = CDbl(row("LocalTotalAmount"))
            If clsCustomerOrderLine.HasValue(row, "ChargeZoneID") Then .ChargeZoneID = CLng(row("ChargeZoneID"))
            If clsCustomerOrderLine.HasValue(row, "OverseasOrder") Then .OverseasOrder = CType(CInt(Val(row("OverseasOrder").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "InvoiceID") Then .InvoiceID = CLng(row("InvoiceID"))
            ' MaxNumberUsed and TotalCartons are converted with CInt, unlike the Long IDs; an
            ' out-of-range stored value makes the conversion throw.
            If clsCustomerOrderLine.HasValue(row, "MaxNumberUsed") Then .MaxNumberUsed = CInt(row("MaxNumberUsed"))
            If clsCustomerOrderLine.HasValue(row, "ExtMovementFlag") Then .ExtMovementFlag = CType(CInt(Val(row("ExtMovementFlag").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "ExportedDate") Then .ExportedDate = CDate(row("ExportedDate"))
            If clsCustomerOrderLine.HasValue(row, "CostsNotUpdated") Then .CostsNotUpdated = CType(CInt(Val(row("CostsNotUpdated").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "CostPort") Then .CostPort = row("CostPort").ToString
            If clsCustomerOrderLine.HasValue(row, "PaymentTermsID") Then .PaymentTermsID = CLng(row("PaymentTermsID"))
            If clsCustomerOrderLine.HasValue(row, "IsReCalcExchangeRate") Then .IsReCalcExchangeRate = CType(CInt(Val(row("IsReCalcExchangeRate").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "ExpectedCartons") Then .ExpectedCartons = CDec(row("ExpectedCartons"))
            If clsCustomerOrderLine.HasValue(row, "AllowReceiptByCarton") Then .AllowReceiptByCarton = CType(CInt(Val(row("AllowReceiptByCarton").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "TotalCartons") Then .TotalCartons = CInt(row("TotalCartons"))
            If clsCustomerOrderLine.HasValue(row, "StockReportedFlag") Then .StockReportedFlag = CType(CInt(Val(row("StockReportedFlag").ToString)), YesNoType)
            ' DateCreated is read back so that the update builder can write the stored creation
            ' date unchanged.
            If clsCustomerOrderLine.HasValue(row, "DateCreated") Then .DateCreated = CDate(row("DateCreated"))
        End With
    End Sub

End Class
