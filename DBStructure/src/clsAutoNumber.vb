''' <summary>
''' Holds string keys that name numbering sequences, plus two shared functions that return SQL text
''' for the next number in a table column; neither function runs the SQL. GetSQL_GenerateNumber
''' builds a code made of a fixed prefix and a zero-padded number. It reads the largest existing
''' value made of the prefix and exactly iNumberLength digits, strips the prefix, adds one and pads
''' again. GetSQL_GetNextNumber returns a plain BIGINT one above the column maximum, optionally
''' narrowed by caller-supplied filter text. If building the text throws, both report through the
''' connection's error handler and return an EXEC LogCriticalError statement instead of the query.
''' </summary>
Public Class clsAutoNumber
#Region "Constant Declaration "
    ''' <summary>
    ''' Each key is only its string value, and the text cannot be inferred from the member name:
    ''' most values are underscore-separated, but some run together (PURCHASEREQUESTTOORDER,
    ''' STANDINGJOURNAL, TYREREPAIRS) and some differ in wording (CycleNumber holds
    ''' CYCLE_COUNT_NUMBER, ManualBASNo holds MANUAL_BAS).
    ''' </summary>
    Public Const Accident As String = "ACCIDENT"
    Public Const AdjustmentNote As String = "ADJUSTMENT_NOTE"
    Public Const Asset As String = "ASSET"
    Public Const BankDeposit As String = "BANK_DEPOSIT"
    Public Const BankReconciliation As String = "BANK_RECONCILIATION"
    Public Const BankReconciliation_StatementNo As String = "BANK_RECONCILIATION_STATEMENTNO"
    Public Const BarcodeNumber As String = "BARCODE_NUMBER"
    Public Const BatchCard As String = "BATCH_CARD"
    Public Const BatchCardSub As String = "BATCH_CARD_SUB"
    Public Const BatchPickJob As String = "BATCH_PICK_JOB"
    Public Const CashReceipt As String = "CASH_RECEIPT"
    Public Const ChequeRun As String = "CHEQUE_RUN"
    Public Const CNPickupRequest As String = "CN_PICKUP_REQUEST"
    Public Const CommonNumber As String = "COMMON_NUMBER"
    Public Const CompanyFatigueRule As String = "COMPANY_FATIGUE_RULE"
    Public Const Consignment As String = "CONSIGNMENT"
    Public Const ConsignmentBooking As String = "CONSIGNMENT_BOOKING"
    Public Const ConsignmentCredit As String = "CONSIGNMENT_CREDIT"
    Public Const ConsignmentTemplate As String = "CONSIGNMENT_TEMPLATE"
    Public Const ConsolidatedConsignment As String = "CONSOLIDATED_CONSIGNMENT"
    Public Const CreditNotes As String = "CREDIT_NOTES"
    Public Const CreditorAdjustment As String = "CREDITOR_ADJUSTMENT"
    Public Const CreditorInvoice As String = "CREDITOR_INVOICE"
    Public Const CreditorInvoiceTemplate As String = "CREDITOR_INVOICE_TEMPLATE"
    Public Const CreditorJournal As String = "CREDITOR_JOURNAL"
    Public Const CreditorPayment As String = "CREDITOR_PAYMENT"
    Public Const CreditorPayment_Bulk As String = "CREDITOR_PAYMENT_BULK"
    Public Const CreditorServiceAdjustment As String = "CREDITOR_SERVICEADJUSTMENT"
    Public Const CreditorServiceInvoice As String = "CREDITOR_SERVICEINVOICE"
    Public Const CreditReconciliation As String = "CREDIT_RECONCILIATION"
    Public Const CRM_Notes As String = "CRM_NOTES"
    Public Const CRM_Prospect As String = "CRM_PROSPECT"
    Public Const CustomerOrder As String = "CUSTOMER_ORDER"
    Public Const CustomerOrderBulkSlip As String = "CUSTOMER_ORDER_BULK_SLIP"
    Public Const CycleNumber As String = "CYCLE_COUNT_NUMBER"
    Public Const Debtor As String = "DEBTOR"
    Public Const DebtorJournal As String = "DEBTOR_JOURNAL"
    Public Const DirectDebitRegister As String = "DIRECT_DEBIT_REGISTER"
    Public Const Documentation As String = "DOCUMENTATION"
    Public Const DriverPayment As String = "DRIVER_PAYMENT"
    Public Const DriverPaymt As String = "DRIVER_PAYMT"
    Public Const EmailLogHeader As String = "EMAIL_LOG_HEADER"
    Public Const ExportInvBatchNo As String = "EXPORT_INVBATCHNO"
    Public Const FatigueRule As String = "FATIGUE_RULE"
    Public Const FCMRegister As String = "FCM_REGISTER"
    Public Const Fleet As String = "FLEET"
    Public Const FuelTransaction As String = "FUEL_TRANSACTION"
    Public Const IMSCustomerOrder As String = "IMS_CUSTOMER_ORDER"
    Public Const IMSRMStockOrder As String = "IMS_RM_STOCK_ORDER"
    Public Const IMSSalesCredit As String = "IMS_SALES_CREDIT"
    Public Const IMSServiceCharge As String = "IMS_SERVICE_CHARGE"
    Public Const IMSStockOrder As String = "IMS_STOCK_ORDER"
    Public Const Incidental As String = "INCIDENTAL"
    Public Const Invoice As String = "INVOICE"
    Public Const InvoiceFinance As String = "INVOICE_FINANCE"
    Public Const InvoiceRun As String = "INVOICE_RUN"
    Public Const Journal As String = "JOURNAL"
    Public Const JournalPosting_BatchNo As String = "JOURNAL_POSTING_BATCHNO"
    Public Const Manifest As String = "MANIFEST"
    Public Const ManifestSPA As String = "MANIFEST_SPA"
    Public Const ManualTripPlan As String = "MANUAL_TRIP_PLAN"
    Public Const ManifestTemplate As String = "MANIFEST_TEMPLATE"
    Public Const ManualBASNo As String = "MANUAL_BAS"
    Public Const ManualQuote As String = "MANUAL_QUOTE"
    Public Const ManualTaxNo As String = "MANUAL_TAX"
    Public Const ManualTemplate As String = "MANUAL_TEMPLATE"
    Public Const MasterBatch As String = "MASTER_BATCH"
    Public Const MFGCostUpdate As String = "MFG_COST_UPDATE"
    Public Const MFGJob As String = "MFG_JOB"
    Public Const MFGJobSub As String = "MFG_JOB_SUB"
    Public Const MFGPickJob As String = "MFG_PICK_JOB"
    Public Const MFGRunNumber As String = "MFG_RUN_NUMBER"
    Public Const PalletLoad As String = "PALLET_LOAD"
    Public Const PreBankReconciliation As String = "PRE_BANK_RECONCILIATION"
    Public Const PreCashReceipt As String = "PRE_CASH_RECEIPT"
    Public Const PreCreditorPayment As String = "PRE_CREDITOR_PAYMENT"
    Public Const PreCreditorPayment_Bulk As String = "PRE_CREDITOR_PAYMENT_BULK"
    Public Const PreCreditReconciliation As String = "PRE_CREDIT_RECONCILIATION"
    Public Const PreInvoiceFinance As String = "PRE_INVOICE_FINANCE"
    Public Const PreJournal As String = "PRE_JOURNAL"
    Public Const PreMFGcostUpdate As String = "PRE_MFGCOST_UPDATE"
    Public Const Product As String = "PRODUCT"
    Public Const ProductStyle As String = "PRODUCT_STYLE"
    Public Const PromptPayment As String = "PROMPT_PAYMENT"
    Public Const PurchaseCredit As String = "PURCHASE_CREDIT"
    Public Const PurchaseOrder As String = "PURCHASE_ORDER"
    Public Const PurchaseOrderCostUpdate As String = "PURCHASE_ORDER_COST_UPDATE"
    Public Const PurchaseOrderDirect As String = "PURCHASE_ORDER_DIRECT"
    Public Const PurchaseRequest As String = "PURCHASE_REQUEST"
    Public Const PurchaseRequestToOrder As String = "PURCHASEREQUESTTOORDER"
    Public Const Quote_CN As String = "QUOTE_CN"
    Public Const RMS_Record As String = "RMS_RECORD"
    Public Const Runsheet As String = "RUNSHEET"
    Public Const SalesCreditNote As String = "SALES_CREDIT_NOTE"
    Public Const SalesOrder As String = "SALES_ORDER"
    Public Const SalesOrderBulkSlip As String = "SALES_ORDER_BULK_SLIP"
    Public Const SalesOrderQuote As String = "SALES_ORDER_QUOTE"
    Public Const SalesOrderTemplate As String = "SALES_ORDER_TEMPLATE"
    Public Const ServiceCharge As String = "SERVICE_CHARGE"
    Public Const ServiceCredit As String = "SERVICE_CREDIT"
    Public Const ServiceCreditNote As String = "SERVICE_CREDITNOTE"
    Public Const ServiceInvoice As String = "SERVICE_INVOICE"
    Public Const ServiceJob As String = "SERVICE_JOB"
    Public Const StandingJournal As String = "STANDINGJOURNAL"
    Public Const StockAdjustment As String = "STOCK_ADJUSTMENT"
    Public Const StockDespatch As String = "STOCK_DESPATCH"
    Public Const StockMovement As String = "STOCK_MOVEMENT"
    Public Const StockOrder As String = "STOCK_ORDER"
    Public Const StockPutaway As String = "STOCK_PUTAWAY"
    Public Const StockReceipt As String = "STOCK_RECEIPT"
    Public Const StockRegrade As String = "STOCK_REGRADE"
    Public Const StockReOrder As String = "STOCK_REORDER"
    Public Const StockReturn As String = "STOCK_RETURN"
    Public Const Stocktake As String = "STOCKTAKE"
    Public Const StorageCharge As String = "STORAGE_CHARGE"
    Public Const SubAsset As String = "SUBASSET"
    Public Const SubcontractorPayment As String = "SUBCONTRACTOR_PAYMENT"
    Public Const Support_Notes As String = "SUPPORT_NOTES"
    Public Const TransportPackage As String = "TRANSPORT_PACKAGE"
    Public Const TripPlan As String = "TRIP_PLAN"
    Public Const TyreRepairs As String = "TYREREPAIRS"
    Public Const VINNumber As String = "VIN_NUMBER"
    Public Const Voucher As String = "VOUCHER"
    Public Const WithholdingTaxForm As String = "WITHHOLDINGTAXFORM"
    Public Const WMS_ConsolCharge As String = "WMS_CONSOL_CHARGE"
#End Region
#Region "Methods"
    ''' <summary>
    ''' Generates the SQL Query to solve next available number 
    ''' based on starting number which is passed by the caller.
    ''' </summary>
    ''' <param name="lStartingNo"></param>
    ''' <param name="sTableName">Table Name</param>
    ''' <param name="sFieldName">Field Name of Primary Key</param>
    ''' <param name="typConnection">Connection Varibales</param>
    ''' <param name="iNumberLength">Text Length of the autogererated number.</param>
    ''' <param name="sPrefix">Text Prefix which appear before the number.</param>
    ''' <returns>SQL Statement </returns>
    ''' <remarks>
    ''' Max No in SQL: will retrive the max number from the table.
    ''' Add +1 to the Max No: will increment the Max Number by one.
    ''' Concatinate the Prefix with the number by adding '0' before the 
    ''' number as per particular length.
    ''' </remarks>
    Public Shared Function GetSQL_GenerateNumber(lStartingNo As Long, sTableName As String, _
                                                 sFieldName As String, typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                                 Optional iNumberLength As Integer = 8, _
                                                 Optional sPrefix As String = "") As String
        ' The function name serves as the result variable, and every later line appends a fragment
        ' to it, so the order of these statements is the order of the SQL text.
        GetSQL_GenerateNumber = ""
        Try
            Dim sWildcardChar As String
            Dim sNumericChar As String

            sNumericChar = ""
            sWildcardChar = ""
            ' The LIKE pattern starts with the literal prefix, so only values carrying this exact
            ' prefix are considered when the maximum is taken.
            sWildcardChar = sPrefix
            ' The length of the numeric part to be computed.
            For iCount As Integer = 1 To iNumberLength
                ' Each pass adds one pad zero and one single-digit class. With prefix "INV" and
                ' length 3, this gives "000" and "INV[0-9][0-9][0-9]". A length of 0 or less skips
                ' the loop, which leaves no pad and a pattern of the prefix alone.
                sNumericChar = sNumericChar & "0"
                sWildcardChar = sWildcardChar & "[0-9]"
            Next

            GetSQL_GenerateNumber = " SELECT " & vbNewLine
            ' The result is the prefix literal followed by the padded number, so the prefix is
            ' written back unchanged rather than read from the stored value.
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "   " & typConnection.dbcConnector.Str2SQL(sPrefix) & vbNewLine
            ' RIGHT(pad + number, digit count) left-pads with zeros. With "INV", 3 and a stored
            ' maximum of "INV041", the digits "041" become 41, then 42, then "00042", then "042",
            ' giving "INV042". A number wider than the pad keeps only its rightmost digits, so 999
            ' + 1 with length 3 gives "000".
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "   + RIGHT ( " & typConnection.dbcConnector.Str2SQL(sNumericChar)
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "   + CAST (" & vbNewLine
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "         CAST (" & vbNewLine
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "             CASE WHEN [MaxNo] IS NULL THEN " & vbNewLine
            ' MAX over no matching rows yields NULL, and the substring of NULL stays NULL. In that
            ' case this value is used, and the +1 below turns it back into lStartingNo. With a
            ' starting number of 1, the first code is "INV001".
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "                 " & lStartingNo - 1 & vbNewLine
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "             ELSE " & vbNewLine
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "                 [MaxNo] " & vbNewLine
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "             END " & vbNewLine
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "         AS BIGINT"
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "         ) + 1 " & vbNewLine
            ' The VARCHAR width is one more than the digit count, so the number can grow by one
            ' digit and still reach RIGHT intact.
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "     AS VARCHAR(" & sNumericChar.Length + 1 & ") "
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "   ) , " & sNumericChar.Length & " )" & vbNewLine
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & " FROM " & vbNewLine
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "   ( " & vbNewLine
            ' The substring starts just after the prefix and takes exactly the digit count. This
            ' is valid because the LIKE filter below only lets through values of precisely that
            ' shape.
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "       SELECT SUBSTRING([MaxNo]," & sPrefix.Length + 1 & "," & sNumericChar.Length & ") AS [MaxNo] " & vbNewLine
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "     FROM "
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "     ( " & vbNewLine
            ' MAX compares text here. Every value that passes the filter has the same prefix and
            ' the same number of digits, so text order matches numeric order, and "INV100"
            ' correctly outranks "INV099".
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "         SELECT MAX([" & sFieldName & "]) AS [MaxNo] " & vbNewLine
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "         FROM   [" & sTableName & "] " & vbNewLine
            ' Values with another prefix, a different digit count or any non-digit in the number
            ' part are excluded. For example, "INV12" or "INVX01" can never become the maximum.
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "         WHERE  [" & sFieldName & "] LIKE " & typConnection.dbcConnector.Str2SQL(sWildcardChar)
            ' SQL Server requires an alias on every derived table, which is why both nested
            ' selects are named.
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "     ) [TempTable]" & vbNewLine
            GetSQL_GenerateNumber = GetSQL_GenerateNumber & "  ) AS MainTable " & vbNewLine


        Catch ex As Exception
            ' On failure, the caller receives a call to LogCriticalError carrying this method's
            ' name. A caller that executes the returned text therefore runs that procedure instead
            ' of getting a number.
            GetSQL_GenerateNumber = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name.ToString & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Generates the SQL query to get next available number
    ''' </summary>
    ''' <param name="sTableName">Table Name</param>
    ''' <param name="sFieldName">Field Name of Primary Key</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <returns>SQL Statement </returns>
    Public Shared Function GetSQL_GetNextNumber(ByVal sTableName As String, _
                                                ByVal sFieldName As String, _
                                                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                                Optional ByVal sWhere_Condition As String = "") As String
        ' The result is built by concatenation, as above. Unlike GetSQL_GenerateNumber, there is
        ' no prefix, no padding and no starting number.
        GetSQL_GetNextNumber = ""
        Try
            GetSQL_GetNextNumber = " SELECT " & vbNewLine
            GetSQL_GetNextNumber = GetSQL_GetNextNumber & "   CAST (" & vbNewLine
            GetSQL_GetNextNumber = GetSQL_GetNextNumber & "         CASE WHEN [MaxNo] IS NULL THEN " & vbNewLine
            ' When the table, or the filtered set, has no rows, MAX is NULL and becomes 0, so the
            ' first number returned is 1.
            GetSQL_GetNextNumber = GetSQL_GetNextNumber & "           0 " & vbNewLine
            GetSQL_GetNextNumber = GetSQL_GetNextNumber & "         ELSE " & vbNewLine
            GetSQL_GetNextNumber = GetSQL_GetNextNumber & "           [MaxNo] " & vbNewLine
            GetSQL_GetNextNumber = GetSQL_GetNextNumber & "         END " & vbNewLine
            ' The maximum is converted to BIGINT before adding one. The column's largest value
            ' must therefore be convertible to a number, or the query fails when it runs.
            GetSQL_GetNextNumber = GetSQL_GetNextNumber & "   AS BIGINT "
            GetSQL_GetNextNumber = GetSQL_GetNextNumber & "   ) + 1 " & vbNewLine
            ' The caller reads the result from the NextNumber column of a single row.
            GetSQL_GetNextNumber = GetSQL_GetNextNumber & "   AS [NextNumber] "
            GetSQL_GetNextNumber = GetSQL_GetNextNumber & " FROM " & vbNewLine
            GetSQL_GetNextNumber = GetSQL_GetNextNumber & "     ( " & vbNewLine
            GetSQL_GetNextNumber = GetSQL_GetNextNumber & "         SELECT MAX([" & sFieldName & "]) AS [MaxNo] " & vbNewLine
            GetSQL_GetNextNumber = GetSQL_GetNextNumber & "         FROM   [" & sTableName & "] " & vbNewLine
            ' The filter text is appended verbatim after the FROM clause. It must therefore supply
            ' its own WHERE keyword, and an empty string leaves the whole table in scope.
            GetSQL_GetNextNumber = GetSQL_GetNextNumber & "     " & sWhere_Condition
            GetSQL_GetNextNumber = GetSQL_GetNextNumber & "     ) [TempTable]" & vbNewLine

        Catch ex As Exception
            ' Same fallback as GetSQL_GenerateNumber: the method's name is logged, and an EXEC
            ' LogCriticalError statement is returned in place of the query.
            GetSQL_GetNextNumber = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name.ToString & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
End Class
