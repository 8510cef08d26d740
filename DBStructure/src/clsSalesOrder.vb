' Loads, prices and saves sales orders, and turns the unshipped part of an order into a back
' order. Reading runs from GetSalesOrder through Populate_SalesOrder to Fill_SalesOrder, which
' copies one DataRow onto a cls_SalesOrder. Saving runs from UpdateSalesOrder through
' GetSQL_Update_SalesOrder, then the lines and extra charges, then CreateBackOrder when the order
' asks for one. CreateBackOrder builds the new order with PopulateBackOrder and inserts it with
' InsertSalesOrder. The price methods share two lazily filled fields: the SALES_ORDER defaults,
' which supply TAX_DECIMALS, and a cache of tax rates keyed by TaxID. ConfirmForecast and
' SaveDeposit run their own multi-step database work, where the order of the steps matters.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Reflection
Imports CentralHandlerLibrary
Imports System.Runtime.InteropServices
Imports AdvancedTextBox
Imports DBStructure.Mod_GlobalFunctions


Partial Public Class clsSalesOrder
    Implements iGetDetails

#Region "Declarations"
    ''' <summary>
    ''' SALES_ORDER default values. The first call to PopulateBackOrder, CalculateOrderLine or
    ''' CalculateTotals creates them, and every later call in the process reuses them. They are read
    ''' for TAX_DECIMALS and DONT_RENUMBER_BACKORDER_LINES.
    ''' </summary>
    Private Shared _typDefault As clsDefaultValueVar
    ''' <summary>
    ''' The lock type that ConfirmForecast passes to clsRecordLock.CheckLock when it checks whether
    ''' another user holds a lock on the order.
    ''' </summary>
    Private Shared _lLockTypeID As Long
    ''' <summary>
    ''' Tax rates keyed by TaxID. PopulateBackOrder and CalculateOrderLine fill an entry from
    ''' NumField1 of the TAX parameter the first time they see that TaxID. Nothing in this class
    ''' removes an entry, so each rate is read from the parameters once per process.
    ''' </summary>
    Private Shared _hstTaxRates As New Hashtable

#End Region


#Region "Functions"
    ''' <summary>
    ''' Returns the highest line number the order has used: the larger of the highest LineNumber on
    ''' its lines and the MaxNumberUsed stored on the header. When the lines have gone past the
    ''' stored value, the stored value is first raised to match them.
    ''' </summary>
    Public Shared Function SalesOrder_MaxNumberUsed(ByVal lOrderID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Integer
        Dim iReturnValue As Integer = 0
        Try
            Dim strSQL As String = ""
            Dim ds As DataSet
            Dim iMaxUsed As Integer = 0
            ' Both aggregates come back in one row. An aggregate with no GROUP BY always gives a
            ' row, so an order with no lines reads as 0 and 0 through ISNULL and the method
            ' returns 0.
            strSQL = "SELECT isnull( MAX(SOL.LineNumber), 0) "
            strSQL &= " , ISNULL(MAX (so.MaxNumberUsed), 0) "
            strSQL &= " FROM SalesOrderLIne SOL "
            strSQL &= " Join SalesOrder SO on SO.ID = SOL.SalesOrderID "
            strSQL &= " WHERE SalesOrderID = " & lOrderID
            ds = typConnection.dbcConnector.GetDataSet(strSQL)
            If ds.Tables(0).Rows.Count > 0 Then
                iReturnValue = Val(ds.Tables(0).Rows(0).Item(0))
                iMaxUsed = Val(ds.Tables(0).Rows(0).Item(1))
            End If
            If iMaxUsed < iReturnValue Then
                strSQL = "Update SalesOrder set MaxNumberUsed = " & iReturnValue
                strSQL &= " WHERE ID = " & lOrderID
                typConnection.dbcConnector.ExecSQL(strSQL)
            Else
                Return iMaxUsed
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached after the header is raised, and after an exception has been reported, when it
        ' returns whatever line maximum had been read by then (0 if the read failed).
        Return iReturnValue
    End Function
      ''' <summary>
      ''' Books a deposit receipt for the order. When the order has an invoice, the receipt is
      ''' allocated to that invoice; a draft invoice is committed first. Otherwise it is referenced
      ''' to the order's pro-forma invoice, which is reserved if there is none yet. The cash receipt
      ''' insert and the debtor's monthly and yearly movements then run as one batch. Returns False
      ''' when any step fails.
      ''' </summary>
      Private Shared Function SaveDeposit(typSalesOrder As cls_SalesOrder, typConnection As IConnectionVars) As Boolean
        Try
            Dim strInvoiceNo As String = ""
            ' The receipt is booked to the order's customer whatever CustomerID the deposit
            ' carried.
            typSalesOrder.DepositDetails.CustomerID = typSalesOrder.CustomerID

            Dim strSQL As String
            Dim iGL_Calendar As cls_FMS_GL_Calendar
            Dim bReturnValue As Boolean
            Dim typMonth As cls_DebtorMonthlyMovement
            Dim typYear As cls_YearlyMovement
            'checking for invoice
            If typSalesOrder.InvoiceID > 0 Then
                strSQL = "SELECT InvoiceNo, StatusID FROM FMS_InvoiceHeader WHERE ID = " &
                    typSalesOrder.InvoiceID
                Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
                ' Three outcomes: a read error is reported and fails; no invoice row (True) fails
                ' further down; a found invoice (False) supplies the payment reference and the
                ' allocation.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                    Case TrueFalseErrorType.Err
                        typConnection.chlHandler.Err_Handler(
                            MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                        Return (False)
                    Case TrueFalseErrorType.False
                        strInvoiceNo = ds.Tables(0).Rows(0).Item("InvoiceNo")
                        typSalesOrder.DepositDetails.PaymentReference = strInvoiceNo

                        If ds.Tables(0).Rows(0).Item("StatusID") = clsParamVar.GetID(typConnection,
                                                                      "INVOICE_STATUS", 0, ReturnTypes.NumField1, False) Then
                            'the invoice needs to be committed before a cash allocation can take place
                            Dim typInvoiceUpdate As cls_InvoiceUpdate
                            typInvoiceUpdate = clsInvoiceUpdate.GetInvoiceUpdateFromInvoice(typSalesOrder.InvoiceID, typConnection, Nothing, False)
                            'save
                            strSQL = clsInvoiceUpdate.GetSQL_Save_InvoiceUpdate(typInvoiceUpdate, typConnection, False)
                            ' An empty statement means no invoice update could be built and counts
                            ' as failure. The update then runs in its own ExecTransaction call
                            ' before the deposits are allocated. If either step fails, the method
                            ' returns before any receipt is written.
                            bReturnValue = strSQL <> ""
                            If bReturnValue Then
                                bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)
                            End If
                            If bReturnValue Then
                                bReturnValue = clsInvoiceUpdate.AllocateDepositsToInvoice(typInvoiceUpdate, typConnection)
                            End If
                            If Not bReturnValue Then
                                Return (False)
                            End If
                        End If

                        Dim typTransaction As cls_DebtorTransaction
                        ' The debtor transaction of the invoice, as a DOCUMENT_REF_TYPE entry-1
                        ' document, as at the receipt date. Its closing balance becomes the
                        ' opening balance of the allocation below.
                        typTransaction = clsDebtorTransaction.GetDebtorTransaction(clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", 1, ReturnTypes.NumField1, False), typSalesOrder.InvoiceID,
                                                                                   typSalesOrder.DepositDetails.ReceiptDate, typConnection)
                        Dim dtDueDate As Date = typTransaction.DueDate
                        Dim decClosingBal As Decimal = typTransaction.ClosingBalanceAmount


                        ' The receipt gets exactly one line, which allocates the whole deposit
                        ' (TotalAmount) to the invoice.
                        typSalesOrder.DepositDetails.Details = New cls_FMS_CashReceiptsLines() {New cls_FMS_CashReceiptsLines}
                        typSalesOrder.DepositDetails.Details(0).DocRefID = typSalesOrder.InvoiceID
                        typSalesOrder.DepositDetails.Details(0).DocRefTypeID =
                           clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", 1, ReturnTypes.NumField1, False)
                        typSalesOrder.DepositDetails.Details(0).AmountPaid = typSalesOrder.DepositDetails.TotalAmount

                        ' do not book this to the document
                        typSalesOrder.DepositDetails.Details(0)._OriginalAmount = typSalesOrder.TotalAmount
                        typSalesOrder.DepositDetails.Details(0)._OpeningBalance = decClosingBal
                        typSalesOrder.DepositDetails.Details(0)._OriginalDate = typSalesOrder.InvoiceDate
                        typSalesOrder.DepositDetails.Details(0)._DueDate = dtDueDate
                        ' Example: an invoice balance of 500 and a deposit of 200 leave a closing
                        ' balance of 300 on the allocation line.
                        typSalesOrder.DepositDetails.Details(0)._ClosingBalance = decClosingBal - typSalesOrder.DepositDetails.TotalAmount
                        typSalesOrder.DepositDetails.Details(0)._DebtorID = typSalesOrder.CustomerID
                        ' The whole deposit is allocated to the invoice, so no unallocated cash is
                        ' carried.
                        typSalesOrder.DepositDetails.UnAllocatedCash = Nothing

                    ' No row for InvoiceID, so there is nothing to allocate to.
                    Case TrueFalseErrorType.True
                        Return (False)
                End Select
            Else
                'otherwise it's a proforma invoice
                Dim typInvoice As New clsInvoiceHeader
                ' AndAlso means a reservation is tried only when the order has no pro-forma
                ' invoice yet. A failed reservation stops the deposit.
                If typSalesOrder.ProFormaInvoiceID = 0 AndAlso
                    Not clsPreInvoice_SalesOrder.ReserveProFormaInvoiceNumber(typSalesOrder, typConnection, True) Then
                    Return (False)
                End If

                ' Looks the pro-forma invoice up by ID. strInvoiceNo as passed here is then used
                ' as the receipt's payment reference.
                typInvoice.GetDetails(typSalesOrder.ProFormaInvoiceID, strInvoiceNo, "", "", "", eSearchField.ID, typConnection.chlHandler)
                typSalesOrder.DepositDetails.ProFormaInvoiceID = typSalesOrder.ProFormaInvoiceID
                typSalesOrder.DepositDetails.PaymentReference = strInvoiceNo


            End If

            ' The cash receipt insert starts the batch. The movement statements are appended
            ' below, so the receipt and both movements are committed or rejected together by the
            ' single ExecTransaction call.
            strSQL = clsCashReceipt.GetSQL_InsertCashReceipt(typSalesOrder.DepositDetails, True, typSalesOrder.DepositDetails.GLPeriodID, typConnection, False)

            iGL_Calendar = New cls_FMS_GL_Calendar
            ' Finds the Debtors GL period for the receipt date. If none is found the method fails
            ' before the batch runs, although an invoice update done above has already been
            ' executed by then.
            If Not clsGL_CalendarFunction.GetGLPeriodID(typSalesOrder.DepositDetails.ReceiptDate, iGL_Calendar, True, typConnection, eGLPeriodStatusField.Debtors) Then
                Return (False)
            End If

            ' The amount is negated because a receipt reduces what the customer owes. A 200
            ' deposit moves both the monthly and the yearly balance by -200 under CashReceipts, in
            ' the order's currency.
            typMonth = clsDebtorMonthlyMovement.GetUpdateMonthlyMovementAmount(typSalesOrder.CustomerID, iGL_Calendar.ID, typSalesOrder.DepositDetails.TotalAmount * -1, eDebtorUpdateMovementTypes.CashReceipts, typConnection, typSalesOrder.CurrencyID)
            typYear = clsDebtorYearlyMovement.GetUpdateYearlyMovementAmount(typSalesOrder.CustomerID, iGL_Calendar.ID, typSalesOrder.DepositDetails.TotalAmount * -1, eDebtorUpdateMovementTypes.CashReceipts, typConnection, typSalesOrder.CurrencyID)

            strSQL &= clsDebtorMonthlyMovement.GetSQL_Save_MonthlyMovement(typMonth, typConnection) & vbNewLine & vbNewLine

            strSQL &= clsDebtorYearlyMovement.GetSQL_Save_YearlyMovement(typYear, True, typConnection) & vbNewLine & vbNewLine

            ' The method's result is the result of the one batch.
            bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)
            Return (bReturnValue)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return (False)

        End Try

    End Function
    ''' <summary>
    ''' Moves an order from Forecast to Quote inside one transaction. Its commitments are removed
    ''' under the old status and reapplied under the new one. After the commit, the status of its
    ''' associated master batches is changed. It fails with a message when the order is not a
    ''' forecast or another user has it locked.
    ''' </summary>
    Public Shared Function ConfirmForecast(ByVal lSalesOrderID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim typSalesOrder As cls_SalesOrder
            Dim strSQL As String
            Dim bReturnValue As Boolean
            Dim strLockUser As String = ""

            ' The header only is loaded (no address, customer or warehouse). The lines are loaded
            ' on the next step because ReApplyCommittments and the master-batch change work from
            ' them.
            typSalesOrder = GetSalesOrder(lSalesOrderID, typConnection, True) 'confirm 

            typSalesOrder.SalesOrderLines = clsSalesOrderLine.GetSalesOrderLines(lSalesOrderID, typConnection, False)

            If typSalesOrder.OperationalStatusID <> clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Forecast, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_8", MsgBoxStyle.Exclamation)
                Return (False)
            End If

            ' have tried to take a lock out but could not because someone else has one out
            If clsRecordLock.CheckLock(_lLockTypeID, lSalesOrderID, False, typConnection, strLockUser, "", 0) <> TrueFalseErrorType.False Then
                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation)
                Return (False)
            End If

            ' If the transaction cannot begin, every step below is skipped and the failure branch
            ' rolls back and reports.
            bReturnValue = typConnection.dbcConnector.BeginTransaction

            strSQL = "UPDATE SalesOrder SET OperationalStatusID = " &
                clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Quote, typConnection)
            strSQL &= " WHERE ID = " & lSalesOrderID

            If bReturnValue Then
                bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            'remove any commitments
            If bReturnValue Then
                ' The in-memory status is still Forecast here, so the commitments removed are
                ' those made under Forecast. Moving this step after the status change below would
                ' roll back under the wrong status.
                strSQL = clsSalesOrderLine.GetSQL_RollbackCommitments(lSalesOrderID, 0, typSalesOrder.OperationalStatusID, typConnection, True, False)
                bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            ' The in-memory status becomes Quote only after the rollback and before the reapply,
            ' so the commitments are rebuilt for a quote.
            typSalesOrder.OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Quote, typConnection)

            If bReturnValue Then
                bReturnValue = ReApplyCommittments(typSalesOrder, False, typConnection)
            End If

            If bReturnValue Then
                bReturnValue = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Any failed step ends here: the transaction is rolled back, the connector's error is
            ' reported, then cleared so a later call does not report it again.
            If Not bReturnValue Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, _
                                                   typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            Else
                ' The master batches are updated only after the commit and outside the
                ' transaction. Its result becomes the return value, so False here can come back
                ' for an order that is already a Quote.
                bReturnValue = clsSalesOrderMakeProduct.ChangeStatusOfAssocMasterBatches(typSalesOrder, True, typConnection)
            End If
            Return (bReturnValue)

        Catch ex As Exception
            ' The exception path rolls back even when no transaction had begun.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return (False)
        End Try
    End Function
    ''' <summary>
    ''' Builds the back order of what the order did not ship and inserts it under the same OrderNo.
    ''' Returns the OrderNo, or "" when nothing could be built or the insert failed. When the caller
    ''' has a transaction open, InsertSalesOrder sees it and joins it rather than opening its own.
    ''' </summary>
    Public Shared Function CreateBackOrder(typSalesOrder As cls_SalesOrder, typConnection As IConnectionVars) As String
        Dim strSalesOrderNo As String = ""
        Try
            Dim typBackOrder As cls_SalesOrder = PopulateBackOrder(typSalesOrder, typConnection)
            If typBackOrder IsNot Nothing Then
                strSalesOrderNo = InsertSalesOrder(typBackOrder, False, False, False, True, typConnection, False)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (strSalesOrderNo)
    End Function
    ''' <summary>
    ''' Builds, without saving, a copy of the order that holds only the quantities still to be
    ''' shipped. The copy gets the next BackOrderNo, Quote status and a fresh financial status. Its
    ''' totals are recomputed from the carried lines alone. Returns Nothing on error.
    ''' </summary>
    Private Shared Function PopulateBackOrder(typSalesOrder As cls_SalesOrder, typConnection As IConnectionVars) As cls_SalesOrder
        Dim typReturnValue As cls_SalesOrder = New cls_SalesOrder()
        Try
            If _typDefault Is Nothing Then
                _typDefault = New clsDefaultValueVar(typConnection, "SALES_ORDER")
            End If
            ' TAX_DECIMALS missing, zero or non-numeric (Val gives 0) falls back to 2 decimals.
            Dim iTaxDecimals As Integer = Val(_typDefault.GetValue("TAX_DECIMALS", EnumReturnValue.Value))
            If iTaxDecimals = 0 Then
                iTaxDecimals = 2
            End If

            ' Starts from a clone so the header (customer, addresses, warehouse, references)
            ' carries over. The fields below are then reset for the new document.
            typReturnValue = typSalesOrder.Clone
            Dim dBackOrder As Double
            Dim sBackorderNo As String

            ' Example: BackOrderNo "00" gives "01", and "09" gives "10". The "00" format pads to
            ' at least two digits, so 99 gives "100".
            dBackOrder = Val(typReturnValue.BackOrderNo) + 1
            sBackorderNo = dBackOrder.ToString("00")
            typReturnValue._CreateBackOrder = False
            typReturnValue.BackOrderNo = sBackorderNo
            typReturnValue.OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Quote, typConnection)
            ' A back order is NonFinancial when the source order asks for non-financial back
            ' orders or is itself NonFinancial. Otherwise it is Backordered.
            If typSalesOrder._BackOrdersNonFinancial Or typSalesOrder.FinancialStatusID = clsSalesOrderFinancialStatusVariables.GetStatusID(eSalesOrdFinancialStatus.NonFinancial, typConnection) Then
                typReturnValue.FinancialStatusID = clsSalesOrderFinancialStatusVariables.GetStatusID(eSalesOrdFinancialStatus.NonFinancial, typConnection)

            Else
                typReturnValue.FinancialStatusID = clsSalesOrderFinancialStatusVariables.GetStatusID(eSalesOrdFinancialStatus.Backordered, typConnection)
            End If

            ' Printing flags, consignment, despatch and invoice dates, totals, invoice links and
            ' extra charges are cleared. The new order's totals then come only from the lines
            ' added below, and it carries no charges.
            typReturnValue.OrderPrinted = 0
            typReturnValue.DespatchDockedPrinted = 0
            typReturnValue.ConsignmentReference = ""
            typReturnValue.LastUpdated = Now
            typReturnValue.DespatchDate = Nothing
            typReturnValue.InvoiceDate = Nothing
            typReturnValue.SubTotal = 0.0#
            typReturnValue.TotalAmount = 0.0#
            typReturnValue.TotalExtraCharges = 0.0#
            typReturnValue.Tax = 0.0#
            typReturnValue.InvoiceID = 0
            typReturnValue.ProFormaInvoiceID = 0
            typReturnValue.SalesOrderExtraCharges = New cls_SalesOrderExtraCharge() {}

            ' An empty array that grows by one for each carried line.
            Dim typLines(-1) As cls_SalesOrderLine
            Dim i As Integer
            Dim iBackOrderLine As Integer
            Dim typLine As cls_SalesOrderLine
            Dim decQty As Decimal
            Dim decUnitPrice As Decimal
            Dim decExtension As Decimal
            Dim decDiscount As Decimal
            Dim decDiscPercentage As Decimal
            Dim decTax As Decimal
            Dim decTaxRate As Decimal

            typReturnValue.PackageLines.Clear()
            For i = 0 To typReturnValue.SalesOrderLines.Length - 1
                With typReturnValue.SalesOrderLines(i)
                    'add a backorder line and insert into new sales order
                    If .BackOrderQty > 0 And (Not ._IsDeleted) And .PromotionPriceID = 0 Then
                        iBackOrderLine = typLines.Length
                        typLine = New cls_SalesOrderLine()
                        If Not _typDefault.GetValue_DefaultValue("DONT_RENUMBER_BACKORDER_LINES") = clsYesNoVar.Yes(typConnection) Then
                            typLine.LineNumber = iBackOrderLine + 1
                        Else
                            typLine.LineNumber = .LineNumber
                        End If
                        typLine.LineTypeID = .LineTypeID
                        typLine.ProductID = .ProductID
                        typLine.ProductUOMID = .ProductUOMID
                        typLine.QtyOrdered = .BackOrderQty
                        ' Stock quantities are in base units. Example: 4 back-ordered boxes with a
                        ' conversion of 12 give 48.
                        typLine.SOHQtyOrdered = .BackOrderQty * ._UOMConvQty
                        typLine.SOHQuantity = .BackOrderQty * ._UOMConvQty
                        typLine._UOMConvQty = ._UOMConvQty
                        typLine.LineCompleted = 0
                        clsProdAltUOM.GetProdAltUOM(.ProductUOMID, typConnection)
                        typLine.UnitCost = .UnitCost
                        typLine.ManualCost = .ManualCost
                        typLine.ManualPrice = .ManualPrice
                        typLine.NonInventory = .NonInventory
                        ' For non-financial back orders, price and excise rate are 0, so the
                        ' extension, tax and total worked out below are all 0. UnitPriceInclTax
                        ' and SystemPrice are not copied in that case.
                        If typSalesOrder._BackOrdersNonFinancial Then
                            typLine.UnitPrice = 0
                            typLine.ExciseRate = 0

                        Else
                            typLine.UnitPrice = .UnitPrice
                            typLine.UnitPriceInclTax = .UnitPriceInclTax
                            typLine.ExciseRate = .ExciseRate
                            typLine.SystemPrice = .SystemPrice
                        End If

                        typLine.ExciseID = .ExciseID
                        typLine.ExciseUnit = .ExciseUnit
                        typLine.TaxID = .TaxID
                        typLine.TaxRate = .TaxRate
                        typLine.DiscPercentage = .DiscPercentage
                        ' Example: a line of order A, back-ordered into B and again into C, still
                        ' points at A's line on C.
                        If .OrigSalesOrderLineID = 0 Then   'if the original sales order line ID is zero, set it to the sales order line ID of the ORIGINAL sales order record
                            typLine.OrigSalesOrderLineID = .ID
                        Else                                'otherwise set the original sales order line ID to the orig. sales order lineID of the original document
                            typLine.OrigSalesOrderLineID = .OrigSalesOrderLineID
                        End If
                        typLine._ProductGroupID = ._ProductGroupID
                        typLine._ParamUOMID = ._ParamUOMID
                        typLine._TraceabilityID = ._TraceabilityID
                        typLine.ExternalConsignmentReference = .ExternalConsignmentReference
                        'calculate values
                        decQty = typLine.QtyOrdered
                        decUnitPrice = typLine.UnitPrice
                        decExtension = gcmlFunction.RoundNumber(decQty * decUnitPrice, -1)
                        decDiscount = 0
                        decDiscPercentage = .DiscPercentage
                        If Not decDiscPercentage = 0 Then
                            decDiscPercentage = decDiscPercentage / 100
                            decDiscount = gcmlFunction.RoundNumber(decExtension * decDiscPercentage, -1)
                            decExtension = gcmlFunction.RoundNumber(decExtension - decDiscount, -1)
                        End If
                        ' The rate comes from the TaxID cache, or from the TAX parameter on a
                        ' first lookup. It does not come from the TaxRate copied onto the line.
                        If _hstTaxRates(.TaxID) Is Nothing Then
                            decTaxRate = typConnection.prmParameters.GetParamID("TAX", SearchParam_Types.ID_CODE_FIELDS, .TaxID, SearchParam_SortByTypes.NumField1)
                            _hstTaxRates(.TaxID) = decTaxRate
                        Else
                            decTaxRate = _hstTaxRates(.TaxID)
                        End If

                        ' Only the tax is rounded to TAX_DECIMALS. The extension, discount and
                        ' line total go through RoundNumber with -1.
                        decTax = gcmlFunction.RoundNumber(decExtension * (decTaxRate / 100), iTaxDecimals)
                        'update document totals
                        typReturnValue.SubTotal += decExtension
                        typReturnValue.Tax += decTax
                        typReturnValue.TotalAmount += decTax + decExtension
                        'populate new order line values
                        typLine.Tax = decTax
                        typLine.LineExtension = decExtension
                        typLine.DiscountAmount = decDiscount
                        typLine.LineTotal = gcmlFunction.RoundNumber(decExtension + decTax, -1)
                        typLine.Comment = .Comment
                        typLine.Tint = .Tint
                        typLine.WarehouseID = .WarehouseID
                        typLine.DespatchDate = .DespatchDate
                        ' ReDim Preserve grows the array by one slot and keeps the lines already
                        ' placed.
                        ReDim Preserve typLines(iBackOrderLine)
                        typLines(iBackOrderLine) = typLine
                    End If
                End With
            Next
            ' The copied lines are replaced by the carried lines alone.
            typReturnValue.SalesOrderLines = typLines
            If typSalesOrder._UsePromotionPricing Then
                ' Reprices every carried line from its own TaxRate and overwrites SubTotal, Tax
                ' and TotalAmount computed above.
                CalculatePromotionPrices(typReturnValue, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Returning Nothing makes CreateBackOrder skip the insert and return "".
            typReturnValue = Nothing
        End Try
        Return (typReturnValue)
    End Function
    ''' <summary>
    ''' Works out one line's discount, extension, tax and total from quantity, unit price, discount
    ''' percentage and the cached tax rate. Only the line object changes. When despatching, the
    ''' shipped quantity is priced; otherwise the ordered quantity is.
    ''' </summary>
    Public Shared Sub CalculateOrderLine(typLine As cls_SalesOrderLine, ByVal bIsDespatching As Boolean, ByVal typConnection As IConnectionVars)
        Dim decTaxAmount As Decimal
        Dim decExtension As Decimal
        Dim decUnitPrice As Decimal
        Dim decQty As Decimal
        Dim decDiscount As Decimal
        Try
            If bIsDespatching Then
                decQty = typLine.QtyShipped
            Else
                decQty = typLine.QtyOrdered
            End If

            If _typDefault Is Nothing Then
                _typDefault = New clsDefaultValueVar(typConnection, "SALES_ORDER")
            End If
            Dim decDiscPercentage As Decimal
            ' TAX_DECIMALS of 0 or missing means 2 decimals, as in PopulateBackOrder.
            Dim iTaxDecimals As Integer = Val(_typDefault.GetValue("TAX_DECIMALS", EnumReturnValue.Value))
            If iTaxDecimals = 0 Then
                iTaxDecimals = 2
            End If

            decUnitPrice = typLine.UnitPrice
            ' Example: 2 at 12.50 gives 25.00. With no discount percentage, DiscountAmount stays 0
            ' and the extension is unchanged.
            decExtension = gcmlFunction.RoundNumber(decQty * decUnitPrice, -1)
            decDiscPercentage = typLine.DiscPercentage
            If Not decDiscPercentage = 0 Then
                decDiscPercentage = decDiscPercentage / 100
                decDiscount = gcmlFunction.RoundNumber(decExtension * decDiscPercentage, -1)
                decExtension = gcmlFunction.RoundNumber(decExtension - decDiscount, -1)
            End If
            Dim decTaxRate As Decimal
            ' Shares the TaxID cache with PopulateBackOrder, so a rate read by either method is
            ' reused by both.
            If _hstTaxRates(typLine.TaxID) Is Nothing Then
                decTaxRate = typConnection.prmParameters.GetParamID("TAX", SearchParam_Types.ID_CODE_FIELDS, typLine.TaxID, SearchParam_SortByTypes.NumField1)
                _hstTaxRates(typLine.TaxID) = decTaxRate
            Else
                decTaxRate = _hstTaxRates(typLine.TaxID)
            End If

            ' Example: an extension of 25.00 at a 15% rate gives 3.75 tax and a 28.75 line total.
            decTaxAmount = gcmlFunction.RoundNumber(decExtension * (decTaxRate / 100), iTaxDecimals)


            typLine.Tax = decTaxAmount
            typLine.LineExtension = decExtension
            typLine.DiscountAmount = decDiscount
            typLine.LineTotal = gcmlFunction.RoundNumber(decExtension + decTaxAmount, -1)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Get / Update"

    Public Shared Function GetSQL_SalesOrder(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        ' sCondition is appended as written, so it must bring its own WHERE or ORDER BY. Any
        ' values it names travel separately as parameters.
        Return " SELECT [SalesOrder].* FROM [SalesOrder] " & sCondition
    End Function

    ''' <summary>
    ''' The order of row lRow of the first table (a blank order when there is none); each column
    ''' fills the member of the same name. _OrigOperationalStatusID keeps the status as loaded.
    ''' </summary>
    Public Shared Function Populate_SalesOrder(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_SalesOrder
        Dim typSalesOrder As New cls_SalesOrder
        Try
            ' A read error is reported and a blank order returned. An empty dataset also gives a
            ' blank order.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    ' An lRow past the last row leaves the order blank, so callers can test ID >
                    ' 0.
                    If dtsDataset.Tables(0).Rows.Count > lRow Then
                        Fill_SalesOrder(typSalesOrder, dtsDataset.Tables(0).Rows(CInt(lRow)))
                        ' Overrides any OrigOperationalStatusID column read by Fill_SalesOrder, so
                        ' the remembered status is always the one just loaded.
                        typSalesOrder._OrigOperationalStatusID = typSalesOrder.OperationalStatusID
                    End If
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSalesOrder
    End Function

    ''' <summary>
    ''' Loads one order by ID, with its address, customer and warehouse unless bHeaderOnly. A blank
    ''' order comes back when the ID matches nothing.
    ''' </summary>
    Public Shared Function GetSalesOrder(ByVal lSalesOrderID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_SalesOrder
        ' The ID goes in as the @ID parameter rather than being written into the SQL text.
        Return GetSalesOrder(" WHERE [ID] = @ID", typConnection, bHeaderOnly, New Hashtable From {{"@ID", lSalesOrderID}})
    End Function

    ''' <summary>
    ''' The first order sSearchClause (with its own WHERE) selects; a blank order when none does.
    ''' Unless bHeaderOnly, its destination address, customer and warehouse state are loaded too.
    ''' htParameters holds the values sSearchClause names.
    ''' </summary>
    Public Shared Function GetSalesOrder(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars, Optional ByVal bHeaderOnly As Boolean = False, Optional ByVal htParameters As Hashtable = Nothing) As cls_SalesOrder
        Dim typSalesOrder As New cls_SalesOrder
        Try
            ' Only row 0 is read. When sSearchClause matches several orders, the rest are ignored.
            typSalesOrder = Populate_SalesOrder(typConnection.dbcConnector.GetDataSet(GetSQL_SalesOrder(typConnection, sSearchClause), "Table", htParameters), typConnection, 0)
            ' The lookups run only for a found order (ID > 0), so a blank result never triggers
            ' address, customer or warehouse reads.
            If Not bHeaderOnly AndAlso typSalesOrder.ID > 0 Then
                clsAddress.GetAddress(typConnection, typSalesOrder.DestinationAddressID, typSalesOrder.DestinationAddress)
                PopulateCustomer(typSalesOrder, typConnection)
                PopulateWarehouse(typSalesOrder, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSalesOrder
    End Function

    ''' <summary>The order's customer (debtor) with its postal address.</summary>
    Public Shared Sub PopulateCustomer(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As IConnectionVars)
        clsSalesOrder_Quote.PopulateCustomer(typSalesOrder, typConnection)
    End Sub

    ''' <summary>Whether the order's warehouse is single-bin and whether it is in stocktake.</summary>
    Public Shared Sub PopulateWarehouse(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As IConnectionVars)
        clsSalesOrder_Quote.PopulateWarehouse(typSalesOrder, typConnection)
    End Sub

    ''' <summary>The order's LastUpdated (Date.MinValue when there is no such order).</summary>
    Public Shared Function GetSalesOrderLastUpdated(ByVal lSalesOrderID As Long, ByVal typConnection As IConnectionVars) As Date
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet("SELECT LastUpdated FROM SalesOrder WHERE ID = @ID", "Table", New Hashtable From {{"@ID", lSalesOrderID}})
            ' A missing order, a NULL LastUpdated and an exception all end at Date.MinValue.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType._False AndAlso Not IsDBNull(dtsDataset.Tables(0).Rows(0).Item("LastUpdated")) Then
                Return CDate(dtsDataset.Tables(0).Rows(0).Item("LastUpdated"))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Date.MinValue
    End Function

    ''' <summary>
    ''' Works out the order's totals from its lines and extra charges: SubTotal is the sum of the
    ''' line extensions, TotalExtraCharges the charges net of their discount, Tax the sum of the
    ''' line and charge taxes (each rounded to TAX_DECIMALS), TotalAmount their sum. Only the
    ''' object in memory changes.
    ''' </summary>
    Public Shared Sub CalculateTotals(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As IConnectionVars)
        Try
            ' Shares the lazily created SALES_ORDER defaults with the other price methods.
            If _typDefault Is Nothing Then _typDefault = New clsDefaultValueVar(typConnection, "SALES_ORDER")
            Dim iTaxDecimals As Integer = Val(_typDefault.GetValue("TAX_DECIMALS", EnumReturnValue.Value))
            If iTaxDecimals = 0 Then iTaxDecimals = 2
            Dim decSubTotal As Decimal = 0
            Dim decCharges As Decimal = 0
            Dim decTax As Decimal = 0
            If typSalesOrder.SalesOrderLines IsNot Nothing Then
                For Each typLine As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                    ' Deleted lines are still in the array, so they are skipped explicitly.
                    If typLine._IsDeleted Then Continue For
                    decSubTotal += typLine.LineExtension
                    ' Each tax is rounded before it is added. Example: lines with extensions
                    ' 100.00 and 50.00 and taxes 15.00 and 7.50, plus a charge of 20.00 less a
                    ' 5.00 discount with 2.25 tax, give SubTotal 150.00, TotalExtraCharges 15.00,
                    ' Tax 24.75 and TotalAmount 189.75.
                    decTax += System.Math.Round(CDec(typLine.Tax), iTaxDecimals)
                Next
            End If
            If typSalesOrder.SalesOrderExtraCharges IsNot Nothing Then
                For Each typCharge As cls_SalesOrderExtraCharge In typSalesOrder.SalesOrderExtraCharges
                    ' Every extra charge counts net of its discount. Charges have no deleted flag
                    ' to skip.
                    decCharges += CDec(typCharge.ChargeTotal) - CDec(typCharge.DiscAmount)
                    decTax += System.Math.Round(CDec(typCharge.Tax), iTaxDecimals)
                Next
            End If
            typSalesOrder.SubTotal = decSubTotal
            typSalesOrder.TotalExtraCharges = decCharges
            typSalesOrder.Tax = decTax
            typSalesOrder.TotalAmount = decSubTotal + decCharges + decTax
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ' The header columns an update writes (those GetSQL_Insert_SalesOrder writes, less the dates
    ' the insert stamps).
    Private Shared ReadOnly _sUpdateColumns As String() = {"OrderNo", "BackOrderNo", "OrderDate", "CustomerID", "EmployeeID", "CustomerReference", "Reference", "CustomerPickupFlag",
        "DestinationID", "DestinationManAddress", "DestinationName", "DestinationAddressID", "DestinationContactName", "DestinationTelephoneNo", "DestinationAreaID", "DeliveryFlag",
        "DeliveryDate", "DeliveryTimeFrom", "DeliveryTimeTo", "WarehouseID", "DispatchBinID", "OperationalStatusID", "FinancialStatusID", "Instructions", "OrderPrinted",
        "DespatchDockedPrinted", "AllowPartialBackorders", "Operator", "SubTotal", "LocalSubTotal", "TotalExtraCharges", "LocalTotalExtraCharges", "Tax", "LocalTax", "TotalAmount",
        "LocalTotalAmount", "ExciseDutyAmount", "IsExciseExempt", "Notes", "LastUserID", "ChargeZoneID", "DeliveryRunID", "ConsignmentReference", "EnteredByID", "SalesmanID",
        "SalesAreaID", "TaxExemptFlag", "TaxExempt", "CarrierID", "IsDirectInvoice", "IsCreditNote", "QuoteID", "CreditStock", "CreditInvoiceID", "CreditReasonID", "DespatchDate",
        "InvoiceDate", "TaxTypeID", "DeliveryRequired", "DespatchedByID", "NumField1", "NumField2", "TextField1", "TextField2", "TextField3", "FlagField1", "FlagField2",
        "BulkPickSlipID", "SubcontractorID", "TransportModeID", "TotalCartons", "IsImported", "OrderTypeID", "MFGWarehouseID", "ProFormaInvoiceID", "ExportedDate", "OrderSourceID",
        "IncotermID", "ReceiverPort", "WeighbridgeDocket", "CurrencyID", "ExchangeRate", "AllowReceiptByCarton", "StockReOrderID", "WebUserID", "ManCustAddressFlag",
        "ManCustomerName", "ManCustomerAddress", "ManCustomerContact", "TemplateID", "BoxNumber", "SourceID", "ServiceID", "OrderLinesTypeID", "FreightCost",
        "ExternalConsignmentNo", "ExternalID", "CarrierLabelFileName", "IsTransfer", "MaxNumberUsed"}

    ''' <summary>
    ''' The UPDATE of the order's header row (LastUpdated and OrderChangedDate take the time); its
    ''' values go into htParameters.
    ''' </summary>
    Public Shared Function GetSQL_Update_SalesOrder(ByVal typSalesOrder As cls_SalesOrder, ByVal htParameters As Hashtable, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' Both change dates take the database server's time through GETDATE() rather than a
            ' parameter.
            Dim lstSet As New List(Of String) From {"[LastUpdated] = GETDATE()", "[OrderChangedDate] = GETDATE()"}
            For Each sColumn As String In _sUpdateColumns
                ' CallByName reads each listed property at run time. Every name in _sUpdateColumns
                ' must therefore be a readable member of cls_SalesOrder and a SalesOrder column; a
                ' name that fails the read throws and lands in the Catch.
                Dim objValue As Object = CallByName(typSalesOrder, sColumn, CallType.Get)
                ' Strings go in as they are. Nothing becomes "" rather than NULL.
                If TypeOf objValue Is String OrElse objValue Is Nothing Then
                    htParameters("@" & sColumn) = If(CStr(objValue), "")
                ElseIf TypeOf objValue Is Date Then
                    ' A date in or before 1900, including an unset Date (year 1), is written as
                    ' NULL.
                    htParameters("@" & sColumn) = If(CDate(objValue).Year > 1900, objValue, DBNull.Value)
                Else
                    ' Every other value (IDs, flags, enums, amounts) is passed as a Double.
                    htParameters("@" & sColumn) = CDbl(objValue)
                End If
                lstSet.Add("[" & sColumn & "] = @" & sColumn)
            Next
            ' Keys are assigned rather than added, so reusing a hashtable just replaces earlier
            ' values. The caller must pass this same hashtable to the execution.
            htParameters("@ID") = typSalesOrder.ID
            sSQL = " UPDATE [SalesOrder] SET " & String.Join(", ", lstSet) & " WHERE [ID] = @ID"
        Catch ex As Exception
            ' On failure the statement returned logs the error through LogCriticalError instead of
            ' updating, so the caller still gets text to execute.
            sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Saves the order as one unit of work: its destination address (unless bFinancialOnly), the
    ''' header, its lines and extra charges, then the back order of what was not shipped when
    ''' _CreateBackOrder is set. It begins and commits its own transaction unless bWithinTxn, where
    ''' the caller owns it. False on any failure. (The stock movements of a despatch, bDespatch, and
    ''' the invoice of bInvoice are not done here.)
    ''' </summary>
    Public Shared Function UpdateSalesOrder(ByVal typSalesOrder As cls_SalesOrder, ByVal bDespatch As Boolean, ByVal bInvoice As Boolean, ByVal bFinancialOnly As Boolean,
                                            ByVal bAllowNegative As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False,
                                            Optional ByVal bFromPurchaseOrder As Boolean = False, Optional ByVal typRePriceConsignment As IRepriceConsignment = Nothing,
                                            Optional ByVal objProgress As Object = Nothing, Optional ByVal bSilent As Boolean = False) As Boolean
        Dim bReturn As Boolean = True
        Try
            ' With bWithinTxn the caller has already begun the transaction and will commit or roll
            ' it back.
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()

            If Not bFinancialOnly Then
                ' The address is saved first so the header is written with its current
                ' DestinationAddressID. -1 signals failure. With bFinancialOnly the address is
                ' left alone and bReturn stays True.
                typSalesOrder.DestinationAddressID = clsAddress.SaveAddress(typSalesOrder.DestinationAddress, typConnection)
                bReturn = (typSalesOrder.DestinationAddressID > -1)
            End If
            ' Set before the statement is built so the update records the current user.
            typSalesOrder.LastUserID = typConnection.chlHandler.UserID
            Dim htParameters As New Hashtable
            ' The hashtable filled while the UPDATE text is built is the one the execution reads
            ' its parameters from.
            If bReturn Then bReturn = typConnection.dbcConnector.ExecTransaction(GetSQL_Update_SalesOrder(typSalesOrder, htParameters, typConnection), htParameters)
            ' Each step runs only when all earlier ones succeeded, so the first failure skips
            ' everything after it.
            If bReturn Then bReturn = clsSalesOrderLine.SaveSalesOrderLines(typSalesOrder, typConnection)
            If bReturn Then bReturn = clsSalesOrderExtraCharge.SaveSalesOrderExtraCharges(typSalesOrder, typConnection)
            ' The back order is built after the lines and charges are saved and joins this
            ' transaction. A "" from CreateBackOrder fails the whole save.
            If bReturn AndAlso typSalesOrder._CreateBackOrder Then bReturn = (CreateBackOrder(typSalesOrder, typConnection) <> "")

            ' Only a method that began the transaction commits or rolls it back. Under bWithinTxn
            ' a failure just returns False to the caller.
            If Not bWithinTxn Then
                If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
                If Not bReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' bSilent hides the connector's error message. An exception is still reported
                    ' by the Catch below.
                    If Not bSilent AndAlso typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If
            ' Aligning the remembered status after a successful save means the next save starts
            ' from the status now stored.
            If bReturn Then typSalesOrder._OrigOperationalStatusID = typSalesOrder.OperationalStatusID
        Catch ex As Exception
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Inserts a new order with its destination address, lines and extra charges and returns its
    ''' OrderNo ("" on any failure). A back order (bIsBackOrder) keeps the OrderNo and BackOrderNo it
    ''' carries; any other order takes the next SALES_ORDER number (with its warehouse's prefix) and
    ''' BackOrderNo "00". bDespatch is handed to the header's insert. Its own transaction unless
    ''' bWithinTxn or one is already open.
    ''' </summary>
    Public Shared Function InsertSalesOrder(ByVal typSalesOrder As cls_SalesOrder, ByVal bDespatch As Boolean, ByVal bInvoice As Boolean, ByVal bAllowNegative As Boolean,
                                            ByVal bIsBackOrder As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As String
        ' The method owns a transaction only when the caller did not say it has one and the
        ' connector has none open. A back order created during UpdateSalesOrder therefore joins
        ' the update's transaction.
        Dim bOwnTxn As Boolean = Not bWithinTxn AndAlso Not typConnection.dbcConnector.IsInTransaction
        Dim bReturn As Boolean = False
        Try
            If bOwnTxn Then typConnection.dbcConnector.BeginTransaction()
            ' The ID is reset because the object may be a clone of a saved order. The identity
            ' read after the insert becomes its only ID.
            typSalesOrder.ID = 0
            ' As in UpdateSalesOrder, the address is saved before the header that refers to it,
            ' and -1 means failure.
            typSalesOrder.DestinationAddressID = clsAddress.SaveAddress(typSalesOrder.DestinationAddress, typConnection)
            bReturn = (typSalesOrder.DestinationAddressID > -1)
            If bReturn Then
                ' @OrderNo is declared in the same batch as the header insert, and the SET
                ' statements below assign it.
                Dim sSQL As String = "DECLARE @OrderNo as nvarchar(20)" & vbNewLine
                Dim htParameters As Hashtable = Nothing
                If bIsBackOrder Then
                    ' A back order keeps its source order's number, passed as a parameter; Nothing
                    ' becomes "".
                    sSQL &= "SET @OrderNo = @BackOrderOrderNo" & vbNewLine
                    htParameters = New Hashtable From {{"@BackOrderOrderNo", If(typSalesOrder.OrderNo, "")}}
                Else
                    ' A new order gets BackOrderNo "00". Its OrderNo is generated inside the batch
                    ' from the SALES_ORDER auto-number with the warehouse's prefix, when the
                    ' warehouse uses one.
                    typSalesOrder.BackOrderNo = "00"
                    sSQL &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber(typConnection, clsAutoNumber.SalesOrder,
                                                                               clsWarehouse.GetOrderNumberPrefix_IfUsed(typSalesOrder.WarehouseID, typConnection), "", False, "", 0, False) & ")" & vbNewLine
                End If
                typSalesOrder.LastUserID = typConnection.chlHandler.UserID
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL & GetSQL_Insert_SalesOrder(typSalesOrder, typConnection, bDespatch), htParameters)
            End If
            If bReturn Then
                ' The ID comes from the connector's identity after the insert. OrderNo is read
                ' back because it may have been generated on the server; when that read returns
                ' nothing, the in-memory OrderNo stays.
                typSalesOrder.ID = typConnection.dbcConnector.Identity
                Dim dtsResult As DataSet = typConnection.dbcConnector.GetDataSet("SELECT OrderNo FROM SalesOrder WHERE ID = @ID", "Table", New Hashtable From {{"@ID", typSalesOrder.ID}})
                If typConnection.dbcConnector.DatasetIsEmpty(dtsResult) = TrueFalseErrorType.False Then typSalesOrder.OrderNo = dtsResult.Tables(0).Rows(0).Item("OrderNo").ToString
                ' Lines are saved only once ID and OrderNo are known.
                bReturn = clsSalesOrderLine.SaveSalesOrderLines(typSalesOrder, typConnection)
            End If
            If bReturn Then bReturn = clsSalesOrderExtraCharge.SaveSalesOrderExtraCharges(typSalesOrder, typConnection)
            If bOwnTxn Then
                If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
                If Not bReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If
        Catch ex As Exception
            If bOwnTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bReturn = False
        End Try
        ' Only a successful insert aligns the remembered status and returns the number. Any
        ' failure returns "".
        If bReturn Then
            typSalesOrder._OrigOperationalStatusID = typSalesOrder.OperationalStatusID
            Return typSalesOrder.OrderNo
        End If
        Return ""
    End Function

    ''' <summary>
    ''' The zone of the order's carrier (SubcontractorID) that its delivery address falls in (a blank
    ''' zone when none); the order keeps its ID in _SubcontractorZoneID.
    ''' </summary>
    Public Shared Function GetSubcontractorZone(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As IConnectionVars) As cls_TMS_SubcontractorZone
        ' A zone that cannot be found becomes a new, empty zone, so the caller never gets Nothing.
        ' Its ID is stored on the order either way.
        Dim typZone As cls_TMS_SubcontractorZone = clsTMS_SubcontractorZone.GetSubcontractorZone(typSalesOrder.SubcontractorID, typSalesOrder.DestinationAddressID, typConnection)
        If typZone Is Nothing Then typZone = New cls_TMS_SubcontractorZone
        typSalesOrder._SubcontractorZoneID = typZone.ID
        Return typZone
    End Function

#End Region

    ''' <summary>
    ''' Reprices the order's lines that carry a promotion (PromotionPriceID) on its order date: a
    ''' promotion no longer active or outside its dates is taken off the line (with its
    ''' percentage discount); an active percentage promotion gives the line its discount. Each
    ''' line's discount, extension, tax and total and the order's subtotal, tax and total are then
    ''' worked out again from quantity, unit price, discount and tax rate, as the back order does.
    ''' </summary>
    Private Shared Sub CalculatePromotionPrices(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As IConnectionVars)
        Try
            ' With no lines the totals are left as they are.
            If typSalesOrder.SalesOrderLines Is Nothing Then Exit Sub
            Dim decSubTotal, decTax As Decimal
            For Each typLine As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                If typLine.PromotionPriceID > 0 Then
                    Dim typPromotion As cls_PromotionPrice = clsPromotionPrice.GetPromotionPrice(typLine.PromotionPriceID, typConnection)
                    ' Example: a promotion effective on the 1st and ending on the 10th is valid
                    ' for an order dated the 10th, because only the date parts are compared. An
                    ' unset EndDate leaves the promotion open-ended.
                    Dim bValid As Boolean = typPromotion.ID > 0 AndAlso typPromotion.Active = YesNoType.Yes AndAlso
                                            typSalesOrder.OrderDate.Date >= typPromotion.EffectiveDate.Date AndAlso
                                            (typPromotion.EndDate = Nothing OrElse typSalesOrder.OrderDate.Date <= typPromotion.EndDate.Date)
                    ' An invalid promotion is removed from the line. Only a percentage promotion
                    ' also clears the discount; the unit price is left as it is.
                    If Not bValid Then
                        If typPromotion.IsPercentageDiscount = YesNoType.Yes Then typLine.DiscPercentage = 0
                        typLine.PromotionPriceID = 0
                    ElseIf typPromotion.IsPercentageDiscount = YesNoType.Yes Then
                        typLine.DiscPercentage = typPromotion.Discount
                    End If
                End If
                ' Every line is repriced, not only promotion lines, and deleted lines are
                ' included. The order's totals become sums over all of them.
                Dim decExtension As Decimal = gcmlFunction.RoundNumber(CDec(typLine.QtyOrdered) * typLine.UnitPrice, -1)
                Dim decDiscount As Decimal = 0
                If typLine.DiscPercentage <> 0 Then
                    decDiscount = gcmlFunction.RoundNumber(decExtension * CDec(typLine.DiscPercentage / 100), -1)
                    decExtension = gcmlFunction.RoundNumber(decExtension - decDiscount, -1)
                End If
                ' The tax uses the line's own TaxRate and RoundNumber with -1, not the TaxID cache
                ' or TAX_DECIMALS.
                Dim decLineTax As Decimal = gcmlFunction.RoundNumber(decExtension * CDec(typLine.TaxRate / 100), -1)
                typLine.DiscountAmount = decDiscount
                typLine.LineExtension = decExtension
                typLine.Tax = decLineTax
                typLine.LineTotal = gcmlFunction.RoundNumber(decExtension + decLineTax, -1)
                decSubTotal += decExtension
                decTax += decLineTax
            Next
            typSalesOrder.SubTotal = decSubTotal
            typSalesOrder.Tax = decTax
            ' TotalAmount is subtotal plus tax, with no extra charges added. A back order, the one
            ' caller here, has had its charges cleared.
            typSalesOrder.TotalAmount = decSubTotal + decTax
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the cls_SalesOrder from the row, column by column: each column the row holds and that is not
    ''' empty fills the member of its name, or the member of its name with a leading underscore
    ''' (a looked-up column); the other members keep their values.
    ''' </summary>
    Private Shared Sub Fill_SalesOrder(ByVal typSalesOrder As cls_SalesOrder, ByVal row As DataRow)
        ' Each value is converted to the member's type. A column that HasValue rejects leaves the
        ' member as it was, which for a new cls_SalesOrder is its default.
        With typSalesOrder
            If clsCustomerOrderLine.HasValue(row, "ID") Then .ID = CLng(row("ID"))
            If clsCustomerOrderLine.HasValue(row, "OrderNo") Then .OrderNo = row("OrderNo").ToString
            If clsCustomerOrderLine.HasValue(row, "BackOrderNo") Then .BackOrderNo = row("BackOrderNo").ToString
            If clsCustomerOrderLine.HasValue(row, "CustomerReference") Then .CustomerReference = row("CustomerReference").ToString
            If clsCustomerOrderLine.HasValue(row, "OrderDate") Then .OrderDate = CDate(row("OrderDate"))
            If clsCustomerOrderLine.HasValue(row, "CustomerID") Then .CustomerID = CLng(row("CustomerID"))
            If clsCustomerOrderLine.HasValue(row, "ProspectID") Then .ProspectID = CLng(row("ProspectID"))
            If clsCustomerOrderLine.HasValue(row, "EmployeeID") Then .EmployeeID = CLng(row("EmployeeID"))
            If clsCustomerOrderLine.HasValue(row, "CustomerPickupFlag") Then .CustomerPickupFlag = CInt(row("CustomerPickupFlag"))
            If clsCustomerOrderLine.HasValue(row, "DestinationID") Then .DestinationID = CLng(row("DestinationID"))
            If clsCustomerOrderLine.HasValue(row, "DestinationManAddress") Then .DestinationManAddress = CInt(row("DestinationManAddress"))
            If clsCustomerOrderLine.HasValue(row, "DestinationAddressID") Then .DestinationAddressID = CLng(row("DestinationAddressID"))
            If clsCustomerOrderLine.HasValue(row, "DestinationAreaID") Then .DestinationAreaID = CLng(row("DestinationAreaID"))
            If clsCustomerOrderLine.HasValue(row, "DestinationName") Then .DestinationName = row("DestinationName").ToString
            If clsCustomerOrderLine.HasValue(row, "DestinationContactName") Then .DestinationContactName = row("DestinationContactName").ToString
            If clsCustomerOrderLine.HasValue(row, "DestinationTelephoneNo") Then .DestinationTelephoneNo = row("DestinationTelephoneNo").ToString
            If clsCustomerOrderLine.HasValue(row, "DeliveryDate") Then .DeliveryDate = CDate(row("DeliveryDate"))
            If clsCustomerOrderLine.HasValue(row, "DeliveryTimeFrom") Then .DeliveryTimeFrom = CDate(row("DeliveryTimeFrom"))
            If clsCustomerOrderLine.HasValue(row, "DeliveryTimeTo") Then .DeliveryTimeTo = CDate(row("DeliveryTimeTo"))
            ' Flag columns go through Val of their text, so a value that does not read as a number
            ' becomes 0 before the cast to YesNoType.
            If clsCustomerOrderLine.HasValue(row, "DeliveryFlag") Then .DeliveryFlag = CType(CInt(Val(row("DeliveryFlag").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "WarehouseID") Then .WarehouseID = CLng(row("WarehouseID"))
            If clsCustomerOrderLine.HasValue(row, "DispatchBinID") Then .DispatchBinID = CLng(row("DispatchBinID"))
            If clsCustomerOrderLine.HasValue(row, "OperationalStatusID") Then .OperationalStatusID = CLng(row("OperationalStatusID"))
            If clsCustomerOrderLine.HasValue(row, "FinancialStatusID") Then .FinancialStatusID = CLng(row("FinancialStatusID"))
            If clsCustomerOrderLine.HasValue(row, "OrderPrinted") Then .OrderPrinted = CInt(row("OrderPrinted"))
            If clsCustomerOrderLine.HasValue(row, "DespatchDockedPrinted") Then .DespatchDockedPrinted = CInt(row("DespatchDockedPrinted"))
            ' The header amounts are read as Double. Excise, cartons, exchange rate and freight
            ' are read as Decimal.
            If clsCustomerOrderLine.HasValue(row, "SubTotal") Then .SubTotal = CDbl(row("SubTotal"))
            If clsCustomerOrderLine.HasValue(row, "TotalExtraCharges") Then .TotalExtraCharges = CDbl(row("TotalExtraCharges"))
            If clsCustomerOrderLine.HasValue(row, "Tax") Then .Tax = CDbl(row("Tax"))
            If clsCustomerOrderLine.HasValue(row, "TotalAmount") Then .TotalAmount = CDbl(row("TotalAmount"))
            If clsCustomerOrderLine.HasValue(row, "LocalSubTotal") Then .LocalSubTotal = CDbl(row("LocalSubTotal"))
            If clsCustomerOrderLine.HasValue(row, "LocalTotalExtraCharges") Then .LocalTotalExtraCharges = CDbl(row("LocalTotalExtraCharges"))
            If clsCustomerOrderLine.HasValue(row, "LocalTax") Then .LocalTax = CDbl(row("LocalTax"))
            If clsCustomerOrderLine.HasValue(row, "LocalTotalAmount") Then .LocalTotalAmount = CDbl(row("LocalTotalAmount"))
            If clsCustomerOrderLine.HasValue(row, "ExciseDutyAmount") Then .ExciseDutyAmount = CDec(row("ExciseDutyAmount"))
            If clsCustomerOrderLine.HasValue(row, "IsExciseExempt") Then .IsExciseExempt = CInt(row("IsExciseExempt"))
            If clsCustomerOrderLine.HasValue(row, "LastUpdated") Then .LastUpdated = CDate(row("LastUpdated"))
            If clsCustomerOrderLine.HasValue(row, "LastUserID") Then .LastUserID = CLng(row("LastUserID"))
            If clsCustomerOrderLine.HasValue(row, "ChargeZoneID") Then .ChargeZoneID = CLng(row("ChargeZoneID"))
            If clsCustomerOrderLine.HasValue(row, "DeliveryRunID") Then .DeliveryRunID = CLng(row("DeliveryRunID"))
            If clsCustomerOrderLine.HasValue(row, "DateEntered") Then .DateEntered = CDate(row("DateEntered"))
            If clsCustomerOrderLine.HasValue(row, "EnteredByID") Then .EnteredByID = CLng(row("EnteredByID"))
            If clsCustomerOrderLine.HasValue(row, "SalesmanID") Then .SalesmanID = CLng(row("SalesmanID"))
            If clsCustomerOrderLine.HasValue(row, "SalesAreaID") Then .SalesAreaID = CLng(row("SalesAreaID"))
            If clsCustomerOrderLine.HasValue(row, "TaxExemptFlag") Then .TaxExemptFlag = CType(CInt(Val(row("TaxExemptFlag").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "TaxExempt") Then .TaxExempt = row("TaxExempt").ToString
            If clsCustomerOrderLine.HasValue(row, "InvoiceID") Then .InvoiceID = CLng(row("InvoiceID"))
            If clsCustomerOrderLine.HasValue(row, "CarrierID") Then .CarrierID = CLng(row("CarrierID"))
            If clsCustomerOrderLine.HasValue(row, "CreditStock") Then .CreditStock = CType(CInt(Val(row("CreditStock").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "IsDirectInvoice") Then .IsDirectInvoice = CType(CInt(Val(row("IsDirectInvoice").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "IsCreditNote") Then .IsCreditNote = CType(CInt(Val(row("IsCreditNote").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "QuoteID") Then .QuoteID = CLng(row("QuoteID"))
            If clsCustomerOrderLine.HasValue(row, "CreditInvoiceID") Then .CreditInvoiceID = CLng(row("CreditInvoiceID"))
            If clsCustomerOrderLine.HasValue(row, "CreditReasonID") Then .CreditReasonID = CLng(row("CreditReasonID"))
            If clsCustomerOrderLine.HasValue(row, "Instructions") Then .Instructions = row("Instructions").ToString
            If clsCustomerOrderLine.HasValue(row, "DespatchDate") Then .DespatchDate = CDate(row("DespatchDate"))
            If clsCustomerOrderLine.HasValue(row, "InvoiceDate") Then .InvoiceDate = CDate(row("InvoiceDate"))
            If clsCustomerOrderLine.HasValue(row, "TaxTypeID") Then .TaxTypeID = CLng(row("TaxTypeID"))
            If clsCustomerOrderLine.HasValue(row, "SalesOrderID") Then .SalesOrderID = CLng(row("SalesOrderID"))
            If clsCustomerOrderLine.HasValue(row, "AllowPartialBackorders") Then .AllowPartialBackorders = CType(CInt(Val(row("AllowPartialBackorders").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "DeliveryRequired") Then .DeliveryRequired = CType(CInt(Val(row("DeliveryRequired").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "AssignedToID") Then .AssignedToID = CLng(row("AssignedToID"))
            If clsCustomerOrderLine.HasValue(row, "Operator") Then .Operator = row("Operator").ToString
            If clsCustomerOrderLine.HasValue(row, "DespatchedByID") Then .DespatchedByID = CLng(row("DespatchedByID"))
            If clsCustomerOrderLine.HasValue(row, "Notes") Then .Notes = row("Notes").ToString
            If clsCustomerOrderLine.HasValue(row, "NumField1") Then .NumField1 = CLng(row("NumField1"))
            If clsCustomerOrderLine.HasValue(row, "NumField2") Then .NumField2 = CLng(row("NumField2"))
            If clsCustomerOrderLine.HasValue(row, "FlagField1") Then .FlagField1 = CType(CInt(Val(row("FlagField1").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "FlagField2") Then .FlagField2 = CType(CInt(Val(row("FlagField2").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "ConsignmentReference") Then .ConsignmentReference = row("ConsignmentReference").ToString
            If clsCustomerOrderLine.HasValue(row, "BulkPickSlipID") Then .BulkPickSlipID = CLng(row("BulkPickSlipID"))
            If clsCustomerOrderLine.HasValue(row, "TextField1") Then .TextField1 = row("TextField1").ToString
            If clsCustomerOrderLine.HasValue(row, "TextField2") Then .TextField2 = row("TextField2").ToString
            If clsCustomerOrderLine.HasValue(row, "TextField3") Then .TextField3 = row("TextField3").ToString
            If clsCustomerOrderLine.HasValue(row, "SubcontractorID") Then .SubcontractorID = CLng(row("SubcontractorID"))
            If clsCustomerOrderLine.HasValue(row, "TransportModeID") Then .TransportModeID = CLng(row("TransportModeID"))
            If clsCustomerOrderLine.HasValue(row, "ReceiverPort") Then .ReceiverPort = row("ReceiverPort").ToString
            If clsCustomerOrderLine.HasValue(row, "TotalCartons") Then .TotalCartons = CDec(row("TotalCartons"))
            If clsCustomerOrderLine.HasValue(row, "WeighbridgeDocket") Then .WeighbridgeDocket = row("WeighbridgeDocket").ToString
            If clsCustomerOrderLine.HasValue(row, "IsImported") Then .IsImported = CType(CInt(Val(row("IsImported").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "OrderTypeID") Then .OrderTypeID = CLng(row("OrderTypeID"))
            If clsCustomerOrderLine.HasValue(row, "MFGWarehouseID") Then .MFGWarehouseID = CLng(row("MFGWarehouseID"))
            If clsCustomerOrderLine.HasValue(row, "ProFormaInvoiceID") Then .ProFormaInvoiceID = CLng(row("ProFormaInvoiceID"))
            If clsCustomerOrderLine.HasValue(row, "ExportedDate") Then .ExportedDate = CDate(row("ExportedDate"))
            If clsCustomerOrderLine.HasValue(row, "OrderChangedDate") Then .OrderChangedDate = CDate(row("OrderChangedDate"))
            If clsCustomerOrderLine.HasValue(row, "ManCustomerName") Then .ManCustomerName = row("ManCustomerName").ToString
            If clsCustomerOrderLine.HasValue(row, "ManCustomerAddress") Then .ManCustomerAddress = row("ManCustomerAddress").ToString
            If clsCustomerOrderLine.HasValue(row, "ManCustomerContact") Then .ManCustomerContact = row("ManCustomerContact").ToString
            If clsCustomerOrderLine.HasValue(row, "MaxNumberUsed") Then .MaxNumberUsed = CInt(row("MaxNumberUsed"))
            If clsCustomerOrderLine.HasValue(row, "ExternalConsignmentNo") Then .ExternalConsignmentNo = row("ExternalConsignmentNo").ToString
            If clsCustomerOrderLine.HasValue(row, "OrderSourceID") Then .OrderSourceID = CLng(row("OrderSourceID"))
            If clsCustomerOrderLine.HasValue(row, "IncotermID") Then .IncotermID = CLng(row("IncotermID"))
            If clsCustomerOrderLine.HasValue(row, "IndentPurchaseOrderID") Then .IndentPurchaseOrderID = CLng(row("IndentPurchaseOrderID"))
            If clsCustomerOrderLine.HasValue(row, "ExternalID") Then .ExternalID = row("ExternalID").ToString
            If clsCustomerOrderLine.HasValue(row, "CurrencyID") Then .CurrencyID = CLng(row("CurrencyID"))
            If clsCustomerOrderLine.HasValue(row, "ExchangeRate") Then .ExchangeRate = CDec(row("ExchangeRate"))
            If clsCustomerOrderLine.HasValue(row, "Reference") Then .Reference = row("Reference").ToString
            If clsCustomerOrderLine.HasValue(row, "AllowReceiptByCarton") Then .AllowReceiptByCarton = CType(CInt(Val(row("AllowReceiptByCarton").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "ActualDespatchDate") Then .ActualDespatchDate = CDate(row("ActualDespatchDate"))
            If clsCustomerOrderLine.HasValue(row, "StockReOrderID") Then .StockReOrderID = CLng(row("StockReOrderID"))
            If clsCustomerOrderLine.HasValue(row, "WebUserID") Then .WebUserID = CLng(row("WebUserID"))
            If clsCustomerOrderLine.HasValue(row, "ManCustAddressFlag") Then .ManCustAddressFlag = CType(CInt(Val(row("ManCustAddressFlag").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "TemplateID") Then .TemplateID = CLng(row("TemplateID"))
            If clsCustomerOrderLine.HasValue(row, "CarrierLabelFileName") Then .CarrierLabelFileName = row("CarrierLabelFileName").ToString
            If clsCustomerOrderLine.HasValue(row, "BoxNumber") Then .BoxNumber = CInt(row("BoxNumber"))
            If clsCustomerOrderLine.HasValue(row, "SourceID") Then .SourceID = CLng(row("SourceID"))
            If clsCustomerOrderLine.HasValue(row, "ServiceID") Then .ServiceID = CLng(row("ServiceID"))
            If clsCustomerOrderLine.HasValue(row, "OrderLinesTypeID") Then .OrderLinesTypeID = CLng(row("OrderLinesTypeID"))
            If clsCustomerOrderLine.HasValue(row, "FreightCost") Then .FreightCost = CDec(row("FreightCost"))
            If clsCustomerOrderLine.HasValue(row, "IsTransfer") Then .IsTransfer = CType(CInt(Val(row("IsTransfer").ToString)), YesNoType)
            ' The underscore members come from looked-up columns. None of them appears in
            ' _sUpdateColumns, so GetSQL_Update_SalesOrder never writes them back.
            If clsCustomerOrderLine.HasValue(row, "OriginalID") Then ._OriginalID = CLng(row("OriginalID"))
            If clsCustomerOrderLine.HasValue(row, "CreateBackOrder") Then ._CreateBackOrder = CBool(row("CreateBackOrder"))
            If clsCustomerOrderLine.HasValue(row, "WarehouseSingleBin") Then ._WarehouseSingleBin = CBool(row("WarehouseSingleBin"))
            If clsCustomerOrderLine.HasValue(row, "WarehouseInStocktake") Then ._WarehouseInStocktake = CBool(row("WarehouseInStocktake"))
            If clsCustomerOrderLine.HasValue(row, "WarehouseDespatchLocationID") Then ._WarehouseDespatchLocationID = CLng(row("WarehouseDespatchLocationID"))
            If clsCustomerOrderLine.HasValue(row, "WarehouseRFFlag") Then ._WarehouseRFFlag = CType(CInt(Val(row("WarehouseRFFlag").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "CreditSalesOrderID") Then ._CreditSalesOrderID = CLng(row("CreditSalesOrderID"))
            If clsCustomerOrderLine.HasValue(row, "CreditInvoiceTotal") Then ._CreditInvoiceTotal = CDbl(row("CreditInvoiceTotal"))
            If clsCustomerOrderLine.HasValue(row, "HasRefreshed") Then ._HasRefreshed = CBool(row("HasRefreshed"))
            ' Populate_SalesOrder replaces this value with the loaded OperationalStatusID straight
            ' after the fill.
            If clsCustomerOrderLine.HasValue(row, "OrigOperationalStatusID") Then ._OrigOperationalStatusID = CLng(row("OrigOperationalStatusID"))
            If clsCustomerOrderLine.HasValue(row, "PrintPickingSlip") Then ._PrintPickingSlip = CBool(row("PrintPickingSlip"))
            If clsCustomerOrderLine.HasValue(row, "PrintPickingSlipWeb") Then ._PrintPickingSlipWeb = CBool(row("PrintPickingSlipWeb"))
            If clsCustomerOrderLine.HasValue(row, "IsQuote_Accepted") Then ._IsQuote_Accepted = CBool(row("IsQuote_Accepted"))
            If clsCustomerOrderLine.HasValue(row, "HasFleetDetails") Then ._HasFleetDetails = CBool(row("HasFleetDetails"))
            If clsCustomerOrderLine.HasValue(row, "BackOrdersNonFinancial") Then ._BackOrdersNonFinancial = CBool(row("BackOrdersNonFinancial"))
            If clsCustomerOrderLine.HasValue(row, "FinanceDetails") Then ._FinanceDetails = CBool(row("FinanceDetails"))
            If clsCustomerOrderLine.HasValue(row, "PromotionProductID") Then ._PromotionProductID = CLng(row("PromotionProductID"))
            If clsCustomerOrderLine.HasValue(row, "UsePromotionPricing") Then ._UsePromotionPricing = CBool(row("UsePromotionPricing"))
            If clsCustomerOrderLine.HasValue(row, "SubcontractorZoneID") Then ._SubcontractorZoneID = CLng(row("SubcontractorZoneID"))
            If clsCustomerOrderLine.HasValue(row, "decCubicConversionUnit") Then ._decCubicConversionUnit = CDec(row("decCubicConversionUnit"))
            If clsCustomerOrderLine.HasValue(row, "CreateStockInWMS") Then ._CreateStockInWMS = CBool(row("CreateStockInWMS"))
            If clsCustomerOrderLine.HasValue(row, "WMSPrincipalID") Then ._WMSPrincipalID = CLng(row("WMSPrincipalID"))
            If clsCustomerOrderLine.HasValue(row, "EditingInvoiced") Then ._EditingInvoiced = CBool(row("EditingInvoiced"))
            If clsCustomerOrderLine.HasValue(row, "PreferredManifestID") Then ._PreferredManifestID = CLng(row("PreferredManifestID"))
            ' The GUID column may come back as a Guid or as text, and both forms are accepted.
            If clsCustomerOrderLine.HasValue(row, "GUID") Then .GUID = If(TypeOf row("GUID") Is Guid, DirectCast(row("GUID"), Guid), New Guid(row("GUID").ToString))
            If clsCustomerOrderLine.HasValue(row, "VersionNo") Then .VersionNo = CLng(row("VersionNo"))
        End With
    End Sub

End Class
