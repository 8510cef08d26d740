' Maps rows of the FMS_CashReceiptsHeader table to and from cls_FMS_CashReceiptsHeader objects,
' and builds the T-SQL text that reads, inserts, updates and deletes those rows. The SQL builders
' only return strings and the caller runs them, so several fragments can be joined into one batch;
' the receipt-number builders declare T-SQL variables that later statements in the same batch
' read. Reading flows from GetFMS_CashReceiptsHeader to GetSQL_FMS_CashReceiptsHeader, then to the
' connector's GetDataSet, then to Populate_FMS_CashReceiptsHeader, which copies one row into a new
' object. Each function catches its own exceptions, reports them through the connection's handler
' and returns a fallback value instead of throwing.
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports System.Globalization.CultureInfo
Imports System.Globalization.DateTimeFormatInfo
Imports LANTAVIA.Enums
Imports DBConnector

''' <summary>
''' Holds no per-instance state besides the dispose flag; all of its work is in Shared functions
''' that take an IConnectionVars, whose dbcConnector formats literals and runs queries and whose
''' chlHandler reports errors.
''' </summary>
Public Class clsCashReceiptsHeader
    Implements IDisposable

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Nothing is released on either path because the class owns no resources; the flag is set
        ' whatever the disposing argument is.
        If Me.disposedValue = False Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Copies row lRow of the first table into a new object. When DatasetIsEmpty reports Error, the
    ''' handler is called and the blank object is returned. When it reports True (no data), no case
    ''' matches and the object comes back with its properties as the constructor left them, so a
    ''' missing row appears as default values rather than as an error.
    ''' </summary>
    Public Shared Function Populate_FMS_CashReceiptsHeader(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_CashReceiptsHeader

        Dim typFMS_CashReceiptsHeader As New cls_FMS_CashReceiptsHeader

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error      ' Error on Getting Data Set
                    typConnection.chlHandler.Err_Handler(reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False      'Data Is Available 
                    ' lRow is narrowed with CInt, so a value beyond the Int32 range raises an
                    ' OverflowException. An index past the last row also throws. Both end up in
                    ' the Catch below.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' CLng, CDec, CDbl and CInt throw on a DBNull column. That exception stops
                        ' the copy at that field, so the returned object keeps the values assigned
                        ' before it and defaults for everything after it.
                        typFMS_CashReceiptsHeader.ID = CLng(.Item("ID"))
                        ' ToString on a DBNull value gives an empty string, so a null text column
                        ' comes back as "" instead of failing.
                        typFMS_CashReceiptsHeader.ReceiptNo = .Item("ReceiptNo").ToString()
                        typFMS_CashReceiptsHeader.FolioNo = .Item("FolioNo").ToString()
                        ' The date columns are the ones guarded against DBNull here; a null date
                        ' leaves the property at its default.
                        If Not IsDBNull(.Item("ReceiptDate")) Then typFMS_CashReceiptsHeader.ReceiptDate = CDate(.Item("ReceiptDate"))
                        typFMS_CashReceiptsHeader.CustomerID = CLng(.Item("CustomerID"))
                        ' Flags are stored as integers and cast to YesNoType; the cast accepts any
                        ' integer, including one that matches no named member.
                        typFMS_CashReceiptsHeader.ParentFlag = CType(CInt(.Item("ParentFlag")), YesNoType)
                        typFMS_CashReceiptsHeader.PaymentReference = .Item("PaymentReference").ToString()
                        typFMS_CashReceiptsHeader.PaymentMethodID = CLng(.Item("PaymentMethodID"))
                        typFMS_CashReceiptsHeader.BankAccountID = CLng(.Item("BankAccountID"))
                        typFMS_CashReceiptsHeader.TotalAmount = CDec(.Item("TotalAmount"))
                        typFMS_CashReceiptsHeader.SettlementDiscount = CDbl(.Item("SettlementDiscount"))
                        typFMS_CashReceiptsHeader.IsPercentageDiscount = CType(CInt(.Item("IsPercentageDiscount")), YesNoType)
                        If Not IsDBNull(.Item("CreatedDate")) Then typFMS_CashReceiptsHeader.CreatedDate = CDate(.Item("CreatedDate"))
                        typFMS_CashReceiptsHeader.DDChequeReferenceNo = .Item("DDChequeReferenceNo").ToString()
                        typFMS_CashReceiptsHeader.DDChequeBank = .Item("DDChequeBank").ToString()
                        typFMS_CashReceiptsHeader.DDChequeBSB_Branch = .Item("DDChequeBSB_Branch").ToString()
                        typFMS_CashReceiptsHeader.DDPayeeName = .Item("DDPayeeName").ToString()
                        typFMS_CashReceiptsHeader.CreditCardTypeID = CLng(.Item("CreditCardTypeID"))
                        typFMS_CashReceiptsHeader.CreditCardNo = .Item("CreditCardNo").ToString()
                        typFMS_CashReceiptsHeader.CreditCardNameOnCard = .Item("CreditCardNameOnCard").ToString()
                        If Not IsDBNull(.Item("CreditCardExpiryDate")) Then typFMS_CashReceiptsHeader.CreditCardExpiryDate = CDate(.Item("CreditCardExpiryDate"))
                        typFMS_CashReceiptsHeader.IsDistributed = CType(CInt(.Item("IsDistributed")), YesNoType)
                        typFMS_CashReceiptsHeader.UnAllocatedCash = CDec(.Item("UnAllocatedCash"))
                        typFMS_CashReceiptsHeader.UnAllocatedDiscount = CDec(.Item("UnAllocatedDiscount"))
                        typFMS_CashReceiptsHeader.UnAllocatedAdjustment = CDec(.Item("UnAllocatedAdjustment"))
                        typFMS_CashReceiptsHeader.BatchReferenceNo = CStr(.Item("BatchReferenceNo"))
                        typFMS_CashReceiptsHeader.GLPeriodID = CLng(.Item("GLPeriodID"))
                        ' Val parses the leading numeric part of the value's text before the cast,
                        ' so a textual value such as "1" still becomes the integer 1.
                        typFMS_CashReceiptsHeader.ReconciliatedFlag = CType(CInt(Val(.Item("ReconciliatedFlag"))), YesNoType)
                        typFMS_CashReceiptsHeader.StatusID = CLng(.Item("StatusID"))
                        typFMS_CashReceiptsHeader.AutoCalculateFlag = CType(CInt(.Item("AutoCalculateFlag")), YesNoType)
                        typFMS_CashReceiptsHeader.VoucherID = CLng(.Item("VoucherID"))
                        typFMS_CashReceiptsHeader.ProFormaInvoiceID = CLng(.Item("ProFormaInvoiceID"))
                        typFMS_CashReceiptsHeader.CurrencyID = CLng(.Item("CurrencyID"))
                        typFMS_CashReceiptsHeader.ExchangeRate = CDec(.Item("ExchangeRate"))
                        typFMS_CashReceiptsHeader.ChangeGiven = CDec(.Item("ChangeGiven"))
                        typFMS_CashReceiptsHeader.AfterpayOrderNo = .Item("AfterpayOrderNo").ToString()
                        typFMS_CashReceiptsHeader.WarehouseID = CLng(.Item("WarehouseID"))
                    End With

            End Select

        Catch excError As Exception
            ' The method name is passed through reflection, and the partly filled object is still
            ' returned below.
            typConnection.chlHandler.Err_Handler(reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typFMS_CashReceiptsHeader
    End Function

    ''' <summary>
    ''' Builds an INSERT batch for one header. bDoNotGenerateNumber takes precedence: when it is
    ''' True, the object's ReceiptNo and FolioNo are written as given and bIsPreCashReceipt is
    ''' ignored. Otherwise a pre-cash receipt gets an empty ReceiptNo plus a folio number, and a
    ''' regular receipt gets a receipt number plus an empty FolioNo. ID is not in the column list,
    ''' so the table supplies it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_CashReceiptsHeader(ByVal typFMS_CashReceiptsHeader As cls_FMS_CashReceiptsHeader,
                                                     ByVal bIsPreCashReceipt As Boolean,
                                                     ByVal typConnection As IConnectionVars,
                                                     Optional ByVal bDoNotGenerateNumber As Boolean = False) As String

        Dim sSQLCode As String = ""

        Try

            ' The two numbers go through T-SQL variables so the numbering expressions run on the
            ' server when the batch executes, not when this string is built. The update builder
            ' also declares @CashReceiptNo, and T-SQL rejects a second DECLARE of the same name in
            ' one batch, so the outputs of the two builders cannot share a batch.
            sSQLCode = sSQLCode & " DECLARE  @CashReceiptNo  AS NVARCHAR(50) "
            sSQLCode = sSQLCode & " DECLARE  @FolioNo  AS NVARCHAR(50) "

            If bDoNotGenerateNumber Then
                sSQLCode = sSQLCode & " SET  @CashReceiptNo  = " & typConnection.dbcConnector.Str2SQL(typFMS_CashReceiptsHeader.ReceiptNo) & vbNewLine
                sSQLCode = sSQLCode & " SET  @FolioNo  = " & typConnection.dbcConnector.Str2SQL(typFMS_CashReceiptsHeader.FolioNo) & vbNewLine
            ElseIf bIsPreCashReceipt Then
                sSQLCode = sSQLCode & " SET  @CashReceiptNo  = '' " & vbNewLine
                sSQLCode = sSQLCode & " SET  @FolioNo  = (" & clsCashReceipt.GetPreCashReceiptNo(typConnection) & ") " & vbNewLine
            Else
                sSQLCode = sSQLCode & " SET  @CashReceiptNo  = (" & clsCashReceipt.GetCashReceiptNo(typConnection) & ") " & vbNewLine
                sSQLCode = sSQLCode & " SET  @FolioNo  = '' " & vbNewLine
            End If

            With typFMS_CashReceiptsHeader
                ' The column list and the VALUES list are matched by position. Adding, removing or
                ' reordering a column in one list needs the same change at the same place in the
                ' other.
                sSQLCode = sSQLCode & " INSERT INTO [FMS_CashReceiptsHeader] "
                sSQLCode = sSQLCode & " ( "
                sSQLCode = sSQLCode & "  [ReceiptNo] "
                sSQLCode = sSQLCode & ", [FolioNo] "
                sSQLCode = sSQLCode & ", [ReceiptDate] "
                sSQLCode = sSQLCode & ", [CustomerID] "
                sSQLCode = sSQLCode & ", [ParentFlag] "
                sSQLCode = sSQLCode & ", [PaymentReference] "
                sSQLCode = sSQLCode & ", [PaymentMethodID] "
                sSQLCode = sSQLCode & ", [BankAccountID] "
                sSQLCode = sSQLCode & ", [TotalAmount] "
                sSQLCode = sSQLCode & ", [SettlementDiscount] "
                sSQLCode = sSQLCode & ", [IsPercentageDiscount] "
                sSQLCode = sSQLCode & ", [CreatedDate] "
                sSQLCode = sSQLCode & ", [DDChequeReferenceNo] "
                sSQLCode = sSQLCode & ", [DDChequeBank] "
                sSQLCode = sSQLCode & ", [DDChequeBSB_Branch] "
                sSQLCode = sSQLCode & ", [DDPayeeName] "
                sSQLCode = sSQLCode & ", [CreditCardTypeID] "
                sSQLCode = sSQLCode & ", [CreditCardNo] "
                sSQLCode = sSQLCode & ", [CreditCardNameOnCard] "
                sSQLCode = sSQLCode & ", [CreditCardExpiryDate] "
                sSQLCode = sSQLCode & ", [IsDistributed] "
                sSQLCode = sSQLCode & ", [UnallocatedCash] "
                sSQLCode = sSQLCode & ", [UnallocatedDiscount] "
                sSQLCode = sSQLCode & ", [UnallocatedAdjustment] "
                sSQLCode = sSQLCode & ", [BatchReferenceNo] "
                sSQLCode = sSQLCode & ", [GLPeriodID] "
                sSQLCode = sSQLCode & ", [ReconciliatedFlag] "
                sSQLCode = sSQLCode & ", [StatusID] "
                sSQLCode = sSQLCode & ", [AutoCalculateFlag] "
                sSQLCode = sSQLCode & ", [VoucherID] "
                sSQLCode = sSQLCode & ", [ProFormaInvoiceID] "
                sSQLCode = sSQLCode & ", [CurrencyID] "
                sSQLCode = sSQLCode & ", [ExchangeRate] "
                sSQLCode = sSQLCode & ", [ChangeGiven] "
                sSQLCode = sSQLCode & ", [AfterpayOrderNo] "
                sSQLCode = sSQLCode & ", [WarehouseID] "
                sSQLCode = sSQLCode & " ) "
                sSQLCode = sSQLCode & " VALUES "
                sSQLCode = sSQLCode & " ( "
                sSQLCode = sSQLCode & "   @CashReceiptNo "
                sSQLCode = sSQLCode & ",  @FolioNo "
                ' Dates and strings go through the connector's Date2SQL and Str2SQL, which produce
                ' the literal text. IDs and flags are concatenated directly, and VB's & writes the
                ' YesNoType enums as their numeric values.
                sSQLCode = sSQLCode & ", " & typConnection.dbcConnector.Date2SQL(.ReceiptDate)
                sSQLCode = sSQLCode & ", " & .CustomerID
                sSQLCode = sSQLCode & ", " & .ParentFlag
                sSQLCode = sSQLCode & ", " & typConnection.dbcConnector.Str2SQL(.PaymentReference)
                sSQLCode = sSQLCode & ", " & .PaymentMethodID
                sSQLCode = sSQLCode & ", " & .BankAccountID
                ' Decimal and Double values are written with the invariant culture, so 1234.5 stays
                ' "1234.5" under a comma culture instead of splitting into two values.
                sSQLCode = sSQLCode & ", " & .TotalAmount.ToString(InvariantCulture)
                sSQLCode = sSQLCode & ", " & .SettlementDiscount.ToString(InvariantCulture)
                sSQLCode = sSQLCode & ", " & .IsPercentageDiscount
                ' CreatedDate comes from the server clock through getdate() at execution time; the
                ' object's CreatedDate is not used on insert.
                sSQLCode = sSQLCode & ", getdate() " & vbNewLine
                sSQLCode = sSQLCode & ", " & typConnection.dbcConnector.Str2SQL(.DDChequeReferenceNo)
                sSQLCode = sSQLCode & ", " & typConnection.dbcConnector.Str2SQL(.DDChequeBank)
                sSQLCode = sSQLCode & ", " & typConnection.dbcConnector.Str2SQL(.DDChequeBSB_Branch)
                sSQLCode = sSQLCode & ", " & typConnection.dbcConnector.Str2SQL(.DDPayeeName)
                sSQLCode = sSQLCode & ", " & .CreditCardTypeID
                sSQLCode = sSQLCode & ", " & typConnection.dbcConnector.Str2SQL(.CreditCardNo)
                sSQLCode = sSQLCode & ", " & typConnection.dbcConnector.Str2SQL(.CreditCardNameOnCard)
                sSQLCode = sSQLCode & ", " & typConnection.dbcConnector.Date2SQL(.CreditCardExpiryDate)
                sSQLCode = sSQLCode & ", " & .IsDistributed
                sSQLCode = sSQLCode & ", " & .UnAllocatedCash.ToString(InvariantCulture)
                sSQLCode = sSQLCode & ", " & .UnAllocatedDiscount.ToString(InvariantCulture)
                sSQLCode = sSQLCode & ", " & .UnAllocatedAdjustment.ToString(InvariantCulture)
                sSQLCode = sSQLCode & ", " & typConnection.dbcConnector.Str2SQL(.BatchReferenceNo)
                sSQLCode = sSQLCode & ", " & .GLPeriodID
                sSQLCode = sSQLCode & ", " & .ReconciliatedFlag
                sSQLCode = sSQLCode & ", " & .StatusID
                sSQLCode = sSQLCode & ", " & .AutoCalculateFlag
                sSQLCode = sSQLCode & ", " & .VoucherID
                sSQLCode = sSQLCode & ", " & .ProFormaInvoiceID
                sSQLCode = sSQLCode & ", " & .CurrencyID
                sSQLCode = sSQLCode & ", " & .ExchangeRate.ToString(InvariantCulture)
                sSQLCode = sSQLCode & ", " & .ChangeGiven.ToString(InvariantCulture)
                sSQLCode = sSQLCode & ", " & typConnection.dbcConnector.Str2SQL(.AfterpayOrderNo)
                sSQLCode = sSQLCode & ", " & .WarehouseID
                sSQLCode = sSQLCode & " ) "
            End With
        Catch excError As Exception
            ' On failure the caller receives an EXEC of LogCriticalError with the method name
            ' instead of a half-built statement, so running the result calls that procedure rather
            ' than a truncated INSERT.
            sSQLCode = "EXEC LogCriticalError '" & reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQLCode
    End Function
    ''' <summary>
    ''' Builds an UPDATE of every column except ID for the row whose ID equals the object's ID. For
    ''' a pre-cash receipt, the object's ReceiptNo and FolioNo are written back as they are.
    ''' Otherwise ReceiptNo is set from the GetCashReceiptNo expression at execution time and
    ''' FolioNo is cleared. For example, a pre-cash receipt saved with bIsPreCashReceipt False
    ''' receives a receipt number and loses its folio number.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_CashReceiptsHeader(ByVal typFMS_CashReceiptsHeader As cls_FMS_CashReceiptsHeader,
                                                    ByVal bIsPreCashReceipt As Boolean,
                                                    ByVal typConnection As IConnectionVars) As String

        Dim sSQLCode As String = ""

        Try
            sSQLCode = sSQLCode & " DECLARE  @CashReceiptNo " & vbNewLine & " AS NVARCHAR(50) " & vbNewLine
            ' The number expression is declared and evaluated on both paths, even though the
            ' pre-cash path never reads @CashReceiptNo.
            sSQLCode = sSQLCode & " SET  @CashReceiptNo " & vbNewLine & " = (" & clsCashReceipt.GetCashReceiptNo(typConnection) & ") " & vbNewLine
            With typFMS_CashReceiptsHeader
                sSQLCode = sSQLCode & " UPDATE [FMS_CashReceiptsHeader] "
                sSQLCode = sSQLCode & " SET "

                ' Unlike the insert, this has no option to keep the object's numbers for a regular
                ' receipt; the regular path writes the server-side expression in every case.
                If bIsPreCashReceipt Then
                    sSQLCode = sSQLCode & " [ReceiptNo] = " & typConnection.dbcConnector.Str2SQL(.ReceiptNo)
                    sSQLCode = sSQLCode & ", [FolioNo] = " & typConnection.dbcConnector.Str2SQL(.FolioNo)
                Else
                    sSQLCode = sSQLCode & " [ReceiptNo] =  @CashReceiptNo " & vbNewLine
                    sSQLCode = sSQLCode & ", [FolioNo] = '' "
                End If
                sSQLCode = sSQLCode & ", [ReceiptDate] = " & typConnection.dbcConnector.Date2SQL(.ReceiptDate)
                sSQLCode = sSQLCode & ", [CustomerID] = " & .CustomerID
                sSQLCode = sSQLCode & ", [ParentFlag] = " & .ParentFlag
                sSQLCode = sSQLCode & ", [PaymentReference] = " & typConnection.dbcConnector.Str2SQL(.PaymentReference)
                sSQLCode = sSQLCode & ", [PaymentMethodID] = " & .PaymentMethodID
                sSQLCode = sSQLCode & ", [BankAccountID] = " & .BankAccountID
                sSQLCode = sSQLCode & ", [TotalAmount] = " & .TotalAmount.ToString(InvariantCulture)
                sSQLCode = sSQLCode & ", [SettlementDiscount] = " & .SettlementDiscount.ToString(InvariantCulture)
                sSQLCode = sSQLCode & ", [IsPercentageDiscount] = " & .IsPercentageDiscount
                ' Unlike the insert, CreatedDate is written from the object. A header loaded by
                ' Populate therefore keeps its stored creation date, while a null date in the
                ' table left the property at its default, which Date2SQL then renders.
                sSQLCode = sSQLCode & ", [CreatedDate] = " & typConnection.dbcConnector.Date2SQL(.CreatedDate)
                sSQLCode = sSQLCode & ", [DDChequeReferenceNo] = " & typConnection.dbcConnector.Str2SQL(.DDChequeReferenceNo)
                sSQLCode = sSQLCode & ", [DDChequeBank] = " & typConnection.dbcConnector.Str2SQL(.DDChequeBank)
                sSQLCode = sSQLCode & ", [DDChequeBSB_Branch] = " & typConnection.dbcConnector.Str2SQL(.DDChequeBSB_Branch)
                sSQLCode = sSQLCode & ", [DDPayeeName] = " & typConnection.dbcConnector.Str2SQL(.DDPayeeName)
                sSQLCode = sSQLCode & ", [CreditCardTypeID] = " & .CreditCardTypeID
                sSQLCode = sSQLCode & ", [CreditCardNo] = " & typConnection.dbcConnector.Str2SQL(.CreditCardNo)
                sSQLCode = sSQLCode & ", [CreditCardNameOnCard] = " & typConnection.dbcConnector.Str2SQL(.CreditCardNameOnCard)
                sSQLCode = sSQLCode & ", [CreditCardExpiryDate] = " & typConnection.dbcConnector.Date2SQL(.CreditCardExpiryDate)
                sSQLCode = sSQLCode & ", [IsDistributed] = " & .IsDistributed
                sSQLCode = sSQLCode & ", [UnAllocatedCash] = " & .UnAllocatedCash.ToString(InvariantCulture)
                sSQLCode = sSQLCode & ", [UnAllocatedDiscount] = " & .UnAllocatedDiscount.ToString(InvariantCulture)
                sSQLCode = sSQLCode & ", [UnAllocatedAdjustment] = " & .UnAllocatedAdjustment.ToString(InvariantCulture)
                sSQLCode = sSQLCode & ", [BatchReferenceNo] = " & typConnection.dbcConnector.Str2SQL(.BatchReferenceNo)
                sSQLCode = sSQLCode & ", [GLPeriodID] = " & .GLPeriodID
                sSQLCode = sSQLCode & ", [StatusID] = " & .StatusID
                sSQLCode = sSQLCode & ", [AutoCalculateFlag] = " & .AutoCalculateFlag
                sSQLCode = sSQLCode & ", [VoucherID] = " & .VoucherID
                sSQLCode = sSQLCode & ", [ProFormaInvoiceID] = " & .ProFormaInvoiceID
                sSQLCode = sSQLCode & ", [CurrencyID] = " & .CurrencyID
                sSQLCode = sSQLCode & ", [ExchangeRate] = " & .ExchangeRate.ToString(InvariantCulture)
                sSQLCode = sSQLCode & ", [ChangeGiven] = " & .ChangeGiven.ToString(InvariantCulture)
                sSQLCode = sSQLCode & ", [AfterpayOrderNo] = " & typConnection.dbcConnector.Str2SQL(.AfterpayOrderNo)
                sSQLCode = sSQLCode & ", [WarehouseID] = " & .WarehouseID
                ' The filter is on ID alone, so the statement changes at most the one row with
                ' that key and changes nothing when .ID is not in the table.
                sSQLCode = sSQLCode & " WHERE "
                sSQLCode = sSQLCode & " [ID] "
                sSQLCode = sSQLCode & " = " & .ID
            End With
        Catch excError As Exception
            sSQLCode = "EXEC LogCriticalError '" & reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQLCode
    End Function
    ''' <summary>
    ''' Removes the single header row with the given ID; this statement does not touch rows in other
    ''' tables that refer to it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_CashReceiptsHeader(ByVal lCashReceiptHeaderID As Long, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [FMS_CashReceiptsHeader] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & lCashReceiptHeaderID
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    Public Shared Function GetSQL_FMS_CashReceiptsHeader(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        'Used to build the SQL Code to retrieve the FMS_CashReceiptsHeader

        Dim sSQLCode As String = ""

        Try
            ' sCondition is appended verbatim after the FROM clause, so it must start with a space
            ' and its own keyword. For example, " WHERE [ID] = 5" yields "... FROM
            ' [FMS_CashReceiptsHeader]  WHERE [ID] = 5". An empty condition selects every row, and
            ' an ORDER BY here decides which row Populate treats as row 0.
            sSQLCode = " SELECT "
            sSQLCode = sSQLCode & "  [ID] "
            sSQLCode = sSQLCode & ", [ReceiptNo] "
            sSQLCode = sSQLCode & ", [FolioNo] "
            sSQLCode = sSQLCode & ", [ReceiptDate] "
            sSQLCode = sSQLCode & ", [CustomerID] "
            sSQLCode = sSQLCode & ", [ParentFlag] "
            sSQLCode = sSQLCode & ", [PaymentReference] "
            sSQLCode = sSQLCode & ", [PaymentMethodID] "
            sSQLCode = sSQLCode & ", [BankAccountID] "
            sSQLCode = sSQLCode & ", [TotalAmount] "
            sSQLCode = sSQLCode & ", [SettlementDiscount] "
            sSQLCode = sSQLCode & ", [IsPercentageDiscount] "
            sSQLCode = sSQLCode & ", [CreatedDate] "
            sSQLCode = sSQLCode & ", [DDChequeReferenceNo] "
            sSQLCode = sSQLCode & ", [DDChequeBank] "
            sSQLCode = sSQLCode & ", [DDChequeBSB_Branch] "
            sSQLCode = sSQLCode & ", [DDPayeeName] "
            sSQLCode = sSQLCode & ", [CreditCardTypeID] "
            sSQLCode = sSQLCode & ", [CreditCardNo] "
            sSQLCode = sSQLCode & ", [CreditCardNameOnCard] "
            sSQLCode = sSQLCode & ", [CreditCardExpiryDate] "
            sSQLCode = sSQLCode & ", [IsDistributed] "
            ' Populate reads these columns by name. DataTable column lookup falls back to a
            ' case-insensitive match, so UnallocatedCash here still answers
            ' .Item("UnAllocatedCash"). A column added here must also be read in Populate and
            ' written by the insert and update builders.
            sSQLCode = sSQLCode & ", [UnallocatedCash] "
            sSQLCode = sSQLCode & ", [UnallocatedDiscount] "
            sSQLCode = sSQLCode & ", [UnallocatedAdjustment] "
            sSQLCode = sSQLCode & ", [BatchReferenceNo] "
            sSQLCode = sSQLCode & ", [GLPeriodID] "
            sSQLCode = sSQLCode & ", [ReconciliatedFlag] "
            sSQLCode = sSQLCode & ", [StatusID] "
            sSQLCode = sSQLCode & ", [AutoCalculateFlag] "
            sSQLCode = sSQLCode & ", [VoucherID] "
            sSQLCode = sSQLCode & ", [ProFormaInvoiceID] "
            sSQLCode = sSQLCode & ", [CurrencyID] "
            sSQLCode = sSQLCode & ", [ExchangeRate] "
            sSQLCode = sSQLCode & ", [ChangeGiven] "
            sSQLCode = sSQLCode & ", [AfterpayOrderNo] "
            sSQLCode = sSQLCode & ", [WarehouseID] "
            sSQLCode = sSQLCode & " FROM [FMS_CashReceiptsHeader] "
            sSQLCode = sSQLCode & sCondition

        Catch excError As Exception
            sSQLCode = "EXEC LogCriticalError '" & reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sSQLCode
    End Function

    Public Shared Function GetSQL_FMS_CashReceiptsHeader_FolioNo(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        'Used to build the SQL Code to retrieve the FMS_CashReceiptsHeader FolioNo
        Dim sSQLCode As String = ""
        Try
            ' Produces a DECLARE and SET that store one FolioNo in @CashReceiptFolioNo for
            ' statements appended after it in the same batch. The condition must narrow the
            ' subquery to at most one row: SQL Server raises an error when a scalar subquery
            ' returns several rows, and leaves the variable NULL when it returns none.
            sSQLCode = " DECLARE  @CashReceiptFolioNo  AS NVARCHAR(50) "
            sSQLCode = sSQLCode & " SET  @CashReceiptFolioNo  = ("
            sSQLCode = sSQLCode & " SELECT "
            sSQLCode = sSQLCode & " [FolioNo] "
            sSQLCode = sSQLCode & " FROM [FMS_CashReceiptsHeader] "
            sSQLCode = sSQLCode & sCondition & " )" & vbNewLine

        Catch excError As Exception
            sSQLCode = "EXEC LogCriticalError '" & reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sSQLCode
    End Function

    Public Shared Function GetSQL_FMS_CashReceiptsHeader_ReceiptNo(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        'Used to build the SQL Code to retrieve the FMS_CashReceiptsHeader ReceiptNo
        Dim sSQLCode As String = ""
        Try
            ' Same pattern for ReceiptNo into @CashReceiptNumber. Its name differs from
            ' @CashReceiptNo, so this fragment can sit in the same batch as the insert or update
            ' text.
            sSQLCode = " DECLARE  @CashReceiptNumber  AS NVARCHAR(50) "
            sSQLCode = sSQLCode & " SET  @CashReceiptNumber  = ("
            sSQLCode = sSQLCode & " SELECT "
            sSQLCode = sSQLCode & " [ReceiptNo] "
            sSQLCode = sSQLCode & " FROM [FMS_CashReceiptsHeader] "
            sSQLCode = sSQLCode & sCondition & " )" & vbNewLine

        Catch excError As Exception
            sSQLCode = "EXEC LogCriticalError '" & reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sSQLCode
    End Function

    Public Shared Function GetSQL_UpdateBankDepositID(lBankDepositID As Long, lCashReceiptID As Long, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' Changes only BankDepositID for one receipt and leaves every other column alone; a
            ' deposit ID of 0 is written as 0, not as NULL.
            sSQL = "  UPDATE FMS_CashReceiptsHeader "
            sSQL = sSQL & " SET BankDepositID = " & lBankDepositID
            sSQL = sSQL & " WHERE ID = " & lCashReceiptID
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetFMS_CashReceiptsHeader(ByVal lFMS_CashReceiptsHeaderID As Long,
                                                 ByVal typConnection As IConnectionVars) As cls_FMS_CashReceiptsHeader
        Dim typFMS_CashReceiptsHeader As New cls_FMS_CashReceiptsHeader
        Try
            ' Builds the clause from the ID, for example 42 gives " WHERE [ID] = 42", and defers
            ' to the clause overload so that both lookups share the withholding tax step.
            typFMS_CashReceiptsHeader = GetFMS_CashReceiptsHeader(" WHERE [ID] = " & lFMS_CashReceiptsHeaderID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return typFMS_CashReceiptsHeader
    End Function

    ''' <summary>
    ''' The search clause may match several rows, but only the first row (index 0) becomes the
    ''' result; when nothing matches, Populate returns the blank object.
    ''' </summary>
    Public Shared Function GetFMS_CashReceiptsHeader(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_FMS_CashReceiptsHeader
        Dim typFMS_CashReceiptsHeader As New cls_FMS_CashReceiptsHeader
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_CashReceiptsHeader(typConnection, sSearchClause)
            ' GetDataSet's result goes straight to Populate, which checks it with DatasetIsEmpty
            ' before reading any row.
            typFMS_CashReceiptsHeader = Populate_FMS_CashReceiptsHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

            ' Only when the Withholding Tax module is installed is the linked form loaded, keyed
            ' by the CashReceipts reference type and this header's ID. For a header that was not
            ' found, that ID is whatever the blank object holds.
            If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.WithholdingTax, typConnection, False) Then
                With typFMS_CashReceiptsHeader
                    .WithholdingTaxForm = clsWithholdingTaxForm.GetFMS_WithholdingTaxForm(eWTReferenceType.CashReceipts, .ID, typConnection)
                    ' A form ID above 0 means a form is linked; both _IsWithholdingTax and
                    ' _WasWithholdingTax are then set to Yes, and otherwise they keep their
                    ' defaults.
                    If .WithholdingTaxForm.ID > 0 Then
                        ._IsWithholdingTax = YesNoType.Yes
                        ._WasWithholdingTax = YesNoType.Yes
                    End If
                End With
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return typFMS_CashReceiptsHeader
    End Function

    ''' <summary>
    ''' Changes only IsDistributed for one receipt. Unlike the other builders, this one converts the
    ''' enum with an explicit CInt before concatenating it. The trailing line break lets the caller
    ''' append further statements to the batch.
    ''' </summary>
    Public Shared Function GetSQL_UpdateCashReceiptDistributedFlag(ByVal lCashReceiptID As Long,
                                                       ByVal ynValue As YesNoType,
                                                       ByVal typConnection As IConnectionVars) As String

        Dim sSQLCode As String = ""

        Try
            sSQLCode = " UPDATE [FMS_CashReceiptsHeader] "
            sSQLCode = sSQLCode & " SET "
            sSQLCode = sSQLCode & " [IsDistributed] = " & CInt(ynValue) & " "
            sSQLCode = sSQLCode & " WHERE "
            sSQLCode = sSQLCode & " [ID] = " & lCashReceiptID & " " & vbNewLine
        Catch excError As Exception
            sSQLCode = "EXEC LogCriticalError '" & reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQLCode
    End Function

End Class
