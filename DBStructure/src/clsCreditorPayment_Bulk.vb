''' <summary>
''' Builds the T-SQL for the creditor bulk-payment header table FMS_CreditorPayment_Bulk and for the
''' grids used to pick and review creditor transactions for a bulk payment. Most methods only return
''' SQL text, so callers can join several pieces into one batch and run it together, as
''' RollbackPreBulkPayment does through CompleteTransaction. A bulk payment is built in one of two
''' modes: as a pre-payment it gets a folio number, no payment number and no approval, and when
''' committed it gets a payment number and is approved by the current user. Reads go from
''' GetSQL_FMS_CreditorPayment_Bulk through the connector into Populate_FMS_CreditorPayment_Bulk,
''' which maps the first row onto the entity. Document-type parameter IDs are cached in shared
''' fields on first use by the transaction grid query, and errors are reported through the
''' connection's handler rather than thrown.
''' </summary>
Public Class clsCreditorPayment_Bulk


    ''' <summary>
    ''' Shared cache of the DOCUMENT_REF_TYPE parameter IDs used to join creditor transactions to
    ''' their source documents. The cache is filled on the first call to
    ''' GetSQL_LoadCreditorTxnToGrid and is then kept for all later calls and connections in the
    ''' process.
    ''' </summary>
    Private Shared _lCreditorDocTypeID_Invoice As Long
    Private Shared _lCreditorDocTypeID_CreditorPayment As Long
    Private Shared _lCreditorDocTypeID_UnAllocatedPayment As Long
    Private Shared _lCreditorDocTypeID_CreditorJournal As Long
    Private Shared _lCreditorDocTypeID_InitialLoad As Long

    ''' <summary>
    ''' Asks the common numbering routine for the next number under the "CREDITOR_PAYMENT_BULK" key.
    ''' On failure the error is reported and an empty string is returned, so callers get text rather
    ''' than an exception.
    ''' </summary>
    Public Shared Function GetCreditorPaymentBulkNo(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sGeneratedNumber As String = ""
        Try

            ' The result is placed unquoted inside parentheses in a SQL SET by the insert and
            ' update builders, so it must be text that SQL can evaluate in that position.
            sGeneratedNumber = clsCommonFunctions.GenerateNumber("CREDITOR_PAYMENT_BULK", typConnection, "", "", False, "", 0, False)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sGeneratedNumber

    End Function

    ''' <summary>
    ''' Same as GetCreditorPaymentBulkNo, but uses the "PRE_CREDITOR_PAYMENT_BULK" key. Its result
    ''' becomes the FolioNo of a bulk payment that is still a pre-payment.
    ''' </summary>
    Public Shared Function GetPreCreditorPaymentNo(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sGeneratedNumber As String = ""
        Try

            sGeneratedNumber = clsCommonFunctions.GenerateNumber("PRE_CREDITOR_PAYMENT_BULK", typConnection, "", "", False, "", 0, False)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sGeneratedNumber
    End Function

    ''' <summary>
    ''' Maps one row of the first table of a dataset onto a new bulk-payment entity. lRow defaults
    ''' to 0, so callers passing only the dataset get the first row. If the dataset is empty, the
    ''' newly constructed entity comes back with its defaults. If the connector reports an error,
    ''' that error is passed to the handler and the default entity is returned as well.
    ''' </summary>
    Public Shared Function Populate_FMS_CreditorPayment_Bulk(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_FMS_CreditorPayment_Bulk

        Dim typCreditorPayment_Bulk As New LANTAVIA.Entities.cls_FMS_CreditorPayment_Bulk
        Try

            ' DatasetIsEmpty gives three outcomes. Only False maps a row. True falls through with
            ' nothing set, and Error reports the connector's stored exception.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False

                    ' The column names read here must match the SELECT list in
                    ' GetSQL_FMS_CreditorPayment_Bulk. The numeric columns are converted without a
                    ' DBNull check, so a NULL in any of them raises an exception, which the Catch
                    ' below reports.
                    With dtsDataset.Tables(0).Rows(lRow)

                        typCreditorPayment_Bulk.ID = CLng(.Item("ID"))
                        typCreditorPayment_Bulk.FolioNo = .Item("FolioNo").ToString
                        typCreditorPayment_Bulk.PaymentNo = .Item("PaymentNo").ToString

                        ' Only the date columns are guarded against DBNull; for a NULL date the
                        ' entity keeps its default value for that property.
                        If IsDBNull(.Item("PaymentDate")) = False Then typCreditorPayment_Bulk.PaymentDate = CDate(.Item("PaymentDate"))
                        If IsDBNull(.Item("PaymentsDueUptoDate")) = False Then typCreditorPayment_Bulk.PaymentsDueUptoDate = CDate(.Item("PaymentsDueUptoDate"))

                        typCreditorPayment_Bulk.CreditorGroupID = CLng(.Item("CreditorGroupID"))
                        typCreditorPayment_Bulk.CreditorID = CLng(.Item("CreditorID"))
                        typCreditorPayment_Bulk.PaymentReference = .Item("PaymentReference").ToString
                        typCreditorPayment_Bulk.TotalAmount = CDbl(.Item("TotalAmount"))
                        typCreditorPayment_Bulk.DirectDebit_EFT_AccountID = CLng(.Item("DirectDebit_EFT_AccountID"))
                        typCreditorPayment_Bulk.DirectDebit_Manual_AccountID = CLng(.Item("DirectDebit_Manual_AccountID"))
                        typCreditorPayment_Bulk.Cheque_Auto_AccountID = CLng(.Item("Cheque_Auto_AccountID"))
                        typCreditorPayment_Bulk.Cheque_Manual_AccountID = CLng(.Item("Cheque_Manual_AccountID"))
                        typCreditorPayment_Bulk.CreditCard_AccountID = CLng(.Item("CreditCard_AccountID"))
                        typCreditorPayment_Bulk.Cash_AccountID = CLng(.Item("Cash_AccountID"))
                        typCreditorPayment_Bulk.StatusID = CLng(.Item("StatusID"))
                        typCreditorPayment_Bulk.CreatedBy = CLng(.Item("CreatedBy"))
                        typCreditorPayment_Bulk.LastUpdatedBy = CLng(.Item("LastUpdatedBy"))
                        typCreditorPayment_Bulk.ApprovedBy = CLng(.Item("ApprovedBy"))
                        If IsDBNull(.Item("CreatedDate")) = False Then typCreditorPayment_Bulk.CreatedDate = CDate(.Item("CreatedDate"))
                        If IsDBNull(.Item("LastUpdated")) = False Then typCreditorPayment_Bulk.LastUpdated = CDate(.Item("LastUpdated"))
                        If IsDBNull(.Item("ApprovedDate")) = False Then typCreditorPayment_Bulk.ApprovedDate = CDate(.Item("ApprovedDate"))
                        If IsDBNull(.Item("InvoiceDate")) = False Then typCreditorPayment_Bulk.InvoiceDate = CDate(.Item("InvoiceDate"))

                    End With
                ' A connector error is reported here with the connector's own exception, not one
                ' raised in this method.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typCreditorPayment_Bulk

    End Function

    ''' <summary>
    ''' Builds an INSERT for one bulk-payment row. bIsPreCreditorPayment decides which of the two
    ''' numbers is generated and whether approval is recorded. The statement declares its own two
    ''' T-SQL variables, so it can appear only once per batch, because T-SQL rejects a second
    ''' DECLARE of the same name. If building fails, the text is replaced by a call to
    ''' LogCriticalError.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_CreditorPayment_Bulk(ByVal typFMS_CreditorPayment_Bulk As LANTAVIA.Entities.cls_FMS_CreditorPayment_Bulk, ByVal bIsPreCreditorPayment As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = sSQL & " DECLARE  @CreditorPayment_Bulk_PaymentNo  AS NVARCHAR(50) "
            sSQL = sSQL & " DECLARE  @CreditorPaymentBulkFolioNo  AS NVARCHAR(50) "

            ' A pre-payment gets a generated folio number and an empty PaymentNo. A committed
            ' payment gets a generated PaymentNo and an empty folio. Exactly one number generator
            ' is called per insert.
            If bIsPreCreditorPayment Then
                sSQL = sSQL & " SET  @CreditorPayment_Bulk_PaymentNo  = '' " & vbNewLine
                ' The generated number is concatenated unquoted inside parentheses, so whatever
                ' GenerateNumber returns is evaluated by SQL Server.
                sSQL = sSQL & " SET  @CreditorPaymentBulkFolioNo  = (" & GetPreCreditorPaymentNo(typConnection) & ") " & vbNewLine
            Else
                sSQL = sSQL & " SET  @CreditorPayment_Bulk_PaymentNo  = (" & GetCreditorPaymentBulkNo(typConnection) & ") " & vbNewLine
                sSQL = sSQL & " SET  @CreditorPaymentBulkFolioNo  = '' " & vbNewLine
            End If
            With typFMS_CreditorPayment_Bulk
                sSQL = sSQL & " INSERT INTO [FMS_CreditorPayment_Bulk] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [FolioNo] "
                sSQL = sSQL & ", [PaymentNo] "
                sSQL = sSQL & ", [PaymentDate] "
                sSQL = sSQL & ", [PaymentsDueUptoDate] "
                sSQL = sSQL & ", [CreditorGroupID] "
                sSQL = sSQL & ", [CreditorID] "
                sSQL = sSQL & ", [PaymentReference] "
                sSQL = sSQL & ", [TotalAmount] "
                sSQL = sSQL & ", [DirectDebit_EFT_AccountID] "
                sSQL = sSQL & ", [DirectDebit_Manual_AccountID] "
                sSQL = sSQL & ", [Cheque_Auto_AccountID] "
                sSQL = sSQL & ", [Cheque_Manual_AccountID] "
                sSQL = sSQL & ", [CreditCard_AccountID] "
                sSQL = sSQL & ", [Cash_AccountID] "
                sSQL = sSQL & ", [StatusID] "
                sSQL = sSQL & ", [CreatedBy] "
                sSQL = sSQL & ", [LastUpdatedBy] "
                sSQL = sSQL & ", [ApprovedBy] "
                sSQL = sSQL & ", [CreatedDate] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [ApprovedDate] "
                sSQL = sSQL & ", [InvoiceDate] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "   @CreditorPaymentBulkFolioNo "
                sSQL = sSQL & ",  @CreditorPayment_Bulk_PaymentNo "
                ' Dates and the reference go through the connector's Date2SQL and Str2SQL
                ' formatting. Numeric IDs and TotalAmount are concatenated directly as their .NET
                ' string form.
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.PaymentDate) & ""
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.PaymentsDueUptoDate) & ""
                sSQL = sSQL & ", " & .CreditorGroupID & ""
                sSQL = sSQL & ", " & .CreditorID & ""
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.PaymentReference) & ""
                sSQL = sSQL & ", " & .TotalAmount & ""
                sSQL = sSQL & ", " & .DirectDebit_EFT_AccountID & ""
                sSQL = sSQL & ", " & .DirectDebit_Manual_AccountID & ""
                sSQL = sSQL & ", " & .Cheque_Auto_AccountID & ""
                sSQL = sSQL & ", " & .Cheque_Manual_AccountID & ""
                sSQL = sSQL & ", " & .CreditCard_AccountID & ""
                sSQL = sSQL & ", " & .Cash_AccountID & ""
                sSQL = sSQL & ", " & .StatusID & ""
                ' CreatedBy and LastUpdatedBy always take the logged-in user from the handler; the
                ' entity's CreatedBy and LastUpdatedBy values are not used on insert.
                sSQL = sSQL & ", " & typConnection.chlHandler.UserID & ""
                sSQL = sSQL & ", " & typConnection.chlHandler.UserID & ""

                ' ApprovedBy is 0 for a pre-payment and the current user for a committed one. The
                ' ApprovedDate branch below follows the same rule, with NULL in place of 0.
                If bIsPreCreditorPayment = True Then
                    sSQL = sSQL & ", 0 "
                Else
                    sSQL = sSQL & ", " & typConnection.chlHandler.UserID & ""
                End If

                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", getdate() "

                ' For a committed payment, CreatedDate, LastUpdated and ApprovedDate all take the
                ' server's getdate() in the same statement.
                If bIsPreCreditorPayment = True Then
                    sSQL = sSQL & ", NULL "
                Else
                    sSQL = sSQL & ", getdate() "
                End If

                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.InvoiceDate) & ""
                sSQL = sSQL & " ) " & vbNewLine
            End With


        Catch ex As Exception
            ' On failure the caller still gets executable SQL, which logs the method name through
            ' LogCriticalError, instead of a half-built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE of one bulk-payment row by ID, with the same pre-payment and commit split
    ''' as the insert. In pre-payment mode the entity's FolioNo and PaymentNo are written back as
    ''' they are. When committing, the folio is cleared, a newly generated payment number is
    ''' written, and approval is stamped with the current user and the entity's ApprovedDate.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_CreditorPayment_Bulk(ByVal typFMS_CreditorPayment_Bulk As LANTAVIA.Entities.cls_FMS_CreditorPayment_Bulk, ByVal bIsPreCreditorPayment As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            ' The payment number variable is declared and generated on every call, whatever
            ' bIsPreCreditorPayment is. Like the insert, this text can appear only once per batch
            ' because of the DECLARE.
            sSQL = sSQL & " DECLARE  @CreditorPayment_Bulk_PaymentNo " & vbNewLine & " AS NVARCHAR(50) " & vbNewLine
            sSQL = sSQL & " SET  @CreditorPayment_Bulk_PaymentNo " & vbNewLine & " = (" & GetCreditorPaymentBulkNo(typConnection) & ") " & vbNewLine
            With typFMS_CreditorPayment_Bulk

                sSQL = sSQL & " UPDATE [FMS_CreditorPayment_Bulk] "
                sSQL = sSQL & " SET "

                ' Pre-payment mode keeps the stored numbers from the entity, quoted through
                ' Str2SQL. Commit mode swaps the folio for the new payment number held in the
                ' T-SQL variable.
                If bIsPreCreditorPayment Then
                    sSQL = sSQL & "  [FolioNo] = " & typConnection.dbcConnector.Str2SQL(.FolioNo) & ""
                    sSQL = sSQL & ", [PaymentNo] = " & typConnection.dbcConnector.Str2SQL(.PaymentNo) & ""
                Else
                    sSQL = sSQL & "  [FolioNo] = '' "
                    sSQL = sSQL & ", [PaymentNo] =  @CreditorPayment_Bulk_PaymentNo " & vbNewLine
                End If
                sSQL = sSQL & ", [PaymentDate] = " & typConnection.dbcConnector.Date2SQL(.PaymentDate) & ""
                sSQL = sSQL & ", [PaymentsDueUptoDate] = " & typConnection.dbcConnector.Date2SQL(.PaymentsDueUptoDate) & ""
                sSQL = sSQL & ", [CreditorGroupID] = " & .CreditorGroupID & ""
                sSQL = sSQL & ", [CreditorID] = " & .CreditorID & ""
                sSQL = sSQL & ", [PaymentReference] = " & typConnection.dbcConnector.Str2SQL(.PaymentReference) & ""
                sSQL = sSQL & ", [TotalAmount] = " & .TotalAmount & ""
                sSQL = sSQL & ", [DirectDebit_EFT_AccountID] = " & .DirectDebit_EFT_AccountID & ""
                sSQL = sSQL & ", [DirectDebit_Manual_AccountID] = " & .DirectDebit_Manual_AccountID & ""
                sSQL = sSQL & ", [Cheque_Auto_AccountID] = " & .Cheque_Auto_AccountID & ""
                sSQL = sSQL & ", [Cheque_Manual_AccountID] = " & .Cheque_Manual_AccountID & ""
                sSQL = sSQL & ", [CreditCard_AccountID] = " & .CreditCard_AccountID & ""
                sSQL = sSQL & ", [Cash_AccountID] = " & .Cash_AccountID & ""
                sSQL = sSQL & ", [StatusID] = " & .StatusID & ""
                sSQL = sSQL & ", [LastUpdatedBy] = " & typConnection.chlHandler.UserID & ""
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                sSQL = sSQL & ", [InvoiceDate] = " & typConnection.dbcConnector.Date2SQL(.InvoiceDate) & ""

                ' Saving as a pre-payment resets any approval to NULL and 0. Committing sets
                ' ApprovedBy to the current user, not to the entity's ApprovedBy.
                If bIsPreCreditorPayment Then
                    sSQL = sSQL & ", [ApprovedDate] = NULL "
                    sSQL = sSQL & ", [ApprovedBy] = 0 "
                Else
                    sSQL = sSQL & ", [ApprovedDate] = " & typConnection.dbcConnector.Date2SQL(.ApprovedDate) & ""
                    sSQL = sSQL & ", [ApprovedBy] = " & typConnection.chlHandler.UserID & ""
                End If

                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                ' The WHERE uses the entity's ID as it stands. An ID of 0 produces a statement
                ' that updates whatever row, if any, has ID 0.
                sSQL = sSQL & .ID & ""

            End With


        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' A plain update that writes the entity's own audit values (CreatedBy, LastUpdatedBy,
    ''' ApprovedBy and their dates) instead of taking the current user, and generates no numbers.
    ''' Only LastUpdated comes from the server clock.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_CreditorPayment_Bulk_NonML(ByVal typFMS_CreditorPayment_Bulk As LANTAVIA.Entities.cls_FMS_CreditorPayment_Bulk, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typFMS_CreditorPayment_Bulk
                ' Each guard reports through the handler and returns an empty string, so a caller
                ' running the result executes nothing. The three checked fields are not among the
                ' columns this statement writes.
                If .FolioNo = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[FolioNo] cannot be empty.", vbCritical)
                    Return sSQL
                End If
                If .PaymentNo = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[PaymentNo] cannot be empty.", vbCritical)
                    Return sSQL
                End If
                If .PaymentReference = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[PaymentReference] cannot be empty.", vbCritical)
                    Return sSQL
                End If

                ' No DECLAREs are emitted, so several of these statements can be concatenated into
                ' one batch, unlike the insert and update builders above.
                sSQL = sSQL & " UPDATE [FMS_CreditorPayment_Bulk] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [PaymentDate] = " & typConnection.dbcConnector.Date2SQL(.PaymentDate) & ""
                sSQL = sSQL & ", [PaymentsDueUptoDate] = " & typConnection.dbcConnector.Date2SQL(.PaymentsDueUptoDate) & ""
                sSQL = sSQL & ", [CreditorGroupID] = " & .CreditorGroupID & ""
                sSQL = sSQL & ", [CreditorID] = " & .CreditorID & ""
                sSQL = sSQL & ", [TotalAmount] = " & .TotalAmount & ""
                sSQL = sSQL & ", [DirectDebit_EFT_AccountID] = " & .DirectDebit_EFT_AccountID & ""
                sSQL = sSQL & ", [DirectDebit_Manual_AccountID] = " & .DirectDebit_Manual_AccountID & ""
                sSQL = sSQL & ", [Cheque_Auto_AccountID] = " & .Cheque_Auto_AccountID & ""
                sSQL = sSQL & ", [Cheque_Manual_AccountID] = " & .Cheque_Manual_AccountID & ""
                sSQL = sSQL & ", [CreditCard_AccountID] = " & .CreditCard_AccountID & ""
                sSQL = sSQL & ", [Cash_AccountID] = " & .Cash_AccountID & ""
                sSQL = sSQL & ", [StatusID] = " & .StatusID & ""
                ' CreatedBy and CreatedDate are rewritten from the entity, so the entity must have
                ' been loaded with its stored values, for example through
                ' GetFMS_CreditorPayment_Bulk, or those columns are overwritten with the entity's
                ' defaults.
                sSQL = sSQL & ", [CreatedBy] = " & .CreatedBy & ""
                sSQL = sSQL & ", [LastUpdatedBy] = " & .LastUpdatedBy & ""
                sSQL = sSQL & ", [ApprovedBy] = " & .ApprovedBy & ""
                sSQL = sSQL & ", [CreatedDate] = " & typConnection.dbcConnector.Date2SQL(.CreatedDate) & ""
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                sSQL = sSQL & ", [ApprovedDate] = " & typConnection.dbcConnector.Date2SQL(.ApprovedDate) & ""
                sSQL = sSQL & ", [InvoiceDate] = " & typConnection.dbcConnector.Date2SQL(.InvoiceDate) & ""
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID & ""

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Returns a DELETE of one bulk row by ID and does not touch headers or lines.
    ''' RollbackPreBulkPayment removes those first, in the same batch.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_CreditorPayment_Bulk(ByVal lBulkPaymentID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [FMS_CreditorPayment_Bulk] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & lBulkPaymentID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Base SELECT of every column that Populate_FMS_CreditorPayment_Bulk reads. sCondition is
    ''' appended right after the FROM clause, so it must start with a space and a WHERE or ORDER BY,
    ''' for example " WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_FMS_CreditorPayment_Bulk(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [FolioNo] "
            sSQL = sSQL & ", [PaymentNo] "
            sSQL = sSQL & ", [PaymentDate] "
            sSQL = sSQL & ", [PaymentsDueUptoDate] "
            sSQL = sSQL & ", [CreditorGroupID] "
            sSQL = sSQL & ", [CreditorID] "
            sSQL = sSQL & ", [PaymentReference] "
            sSQL = sSQL & ", [TotalAmount] "
            sSQL = sSQL & ", [DirectDebit_EFT_AccountID] "
            sSQL = sSQL & ", [DirectDebit_Manual_AccountID] "
            sSQL = sSQL & ", [Cheque_Auto_AccountID] "
            sSQL = sSQL & ", [Cheque_Manual_AccountID] "
            sSQL = sSQL & ", [CreditCard_AccountID] "
            sSQL = sSQL & ", [Cash_AccountID] "
            sSQL = sSQL & ", [StatusID] "
            sSQL = sSQL & ", [CreatedBy] "
            sSQL = sSQL & ", [LastUpdatedBy] "
            sSQL = sSQL & ", [ApprovedBy] "
            sSQL = sSQL & ", [CreatedDate] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [ApprovedDate] "
            sSQL = sSQL & ", [InvoiceDate] "
            sSQL = sSQL & " FROM [FMS_CreditorPayment_Bulk] "
            ' An empty sCondition returns every bulk-payment row.
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Lists the creditor payment headers, with creditor, localised payment type and status,
    ''' reference and cheque number. The inner query is wrapped as a derived table so that
    ''' sCondition can filter and sort on its aliases, including BulkPaymentID, which is not in the
    ''' outer SELECT list.
    ''' </summary>
    Public Shared Function GetSQL_CreditorTxnSummary(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [CreditorID] "
            sSQL += ", [CreditorCode] "
            sSQL += ", [Creditor] "
            sSQL += ", [PaymentType] "
            sSQL += ", [Reference]"
            sSQL += ", [ChequeNo]"
            sSQL += ", [TotalPayment] "
            sSQL += ", [StatusDesc] "
            sSQL += ", [PaymentTypeID]"
            sSQL += ", [ChequeID]"
            ' Valid is a constant 1 on every row. The summary grid's empty table from
            ' GetInitialisedDataview_Summary also has this column.
            sSQL += ", 1 AS [Valid]"
            sSQL += " FROM "
            ' The derived table is aliased [FMS_CreditorPaymentsHeader], so the outer WHERE and
            ' ORDER BY in sCondition resolve against these computed columns rather than the base
            ' table.
            sSQL += " ( "
            sSQL += " SELECT "
            sSQL += "  CPH.[ID] "
            sSQL += ", CPH.[CreditorID] "
            sSQL += ", C.Code AS [CreditorCode] "
            sSQL += ", C.Name AS [Creditor] "
            ' Language fallback: if no Param_ML row exists for the current language, the base
            ' Param description is shown. Status uses the same CASE below.
            sSQL += ", CASE WHEN PayType_ML.ID IS NULL THEN "
            sSQL += "       PayType.Description "
            sSQL += "  ELSE "
            sSQL += "       PayType_ML.Description "
            sSQL += "  END "
            sSQL += "  AS [PaymentType] "
            sSQL += ", CASE WHEN Status_ML.ID IS NULL THEN "
            sSQL += "       Status.Description "
            sSQL += "  ELSE "
            sSQL += "       Status_ML.Description "
            sSQL += "  END "
            sSQL += "  AS [StatusDesc] "
            sSQL += ", CPH.[PaymentReference] AS [Reference]"
            sSQL += ", CPH.[TotalAmount] AS [TotalPayment] "
            sSQL += ", CPH.[PaymentMethodID] AS [PaymentTypeID]"
            sSQL += ", CPH.[BulkPaymentID] AS [BulkPaymentID]"
            sSQL += ", CPH.[ChequeID] "
            sSQL += ", [Cheque].[ChequeNo] "
            sSQL += " FROM [FMS_CreditorPaymentsHeader] CPH "
            sSQL += "      INNER JOIN [Creditor] C ON CPH.CreditorID = C.ID "
            sSQL += "      LEFT JOIN [Param] PayType ON CPH.PaymentMethodID = PayType.ID "
            ' The INNER JOIN to Creditor drops any header whose creditor row is missing. The LEFT
            ' JOINs keep headers that have no payment type, status or cheque, and show NULLs for
            ' them.
            sSQL += "      LEFT JOIN [Param_ML] PayType_ML ON PayType.ID = PayType_ML.ParamID AND PayType_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
            sSQL += "      LEFT JOIN [Param] Status ON CPH.StatusID = Status.ID "
            sSQL += "      LEFT JOIN [Param_ML] Status_ML ON Status.ID = Status_ML.ParamID AND Status_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
            sSQL += "      LEFT JOIN [FMS_ChequeRegister] Cheque ON CPH.ChequeID = Cheque.ID "
            sSQL += " ) AS [FMS_CreditorPaymentsHeader] "
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the summary rows belonging to one bulk payment. If the query fails, the error is
    ''' reported and an empty DataView with no table is returned.
    ''' </summary>
    Public Shared Function GetCreditorTxnSummary(ByVal lBulkPaymentID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView
        Dim dvDataview As New DataView
        Try

            Dim sSQL As String = ""
            Dim sCondition As String = ""
            ' For bulk ID 42 the condition is " WHERE BulkPaymentID = 42 ORDER BY PaymentType,
            ' CreditorCode, ID ". The trailing ID keeps the order stable when payment type and
            ' creditor code are the same.
            sCondition = " WHERE BulkPaymentID = " & lBulkPaymentID
            sCondition += " ORDER BY PaymentType, CreditorCode, ID "

            sSQL = GetSQL_CreditorTxnSummary(typConnection, sCondition)
            dvDataview = typConnection.dbcConnector.GetDataView(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return dvDataview
    End Function

    ''' <summary>
    ''' Wraps the bulk insert for use at the start of a larger batch. bIsCommit is inverted into the
    ''' insert's pre-payment flag, so False saves a pre-payment with a folio number and True saves
    ''' an approved payment with a payment number.
    ''' </summary>
    Public Shared Function GetSQL_InsertCreditorPayment_Bulk(ByVal typCreditorPayment_Bulk As LANTAVIA.Entities.cls_FMS_CreditorPayment_Bulk, ByVal bIsCommit As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            Dim sCreditorPaymentBulkID As String = " @CreditorPaymentBulkID "
            ' @CreditorPaymentBulkID is declared here so that SQL appended after this text in the
            ' same batch can refer to the new row's ID.
            sSQL = " DECLARE " & sCreditorPaymentBulkID & " AS BIGINT " & vbNewLine & vbNewLine
            ' Because of the DECLAREs here and inside the insert, this text can appear only once
            ' in a batch.
            sSQL = sSQL & GetSQL_Insert_FMS_CreditorPayment_Bulk(typCreditorPayment_Bulk, Not bIsCommit, typConnection) & vbNewLine & vbNewLine
            ' @@IDENTITY holds the last identity value generated in the session, so this SET must
            ' directly follow the INSERT with no other identity-generating statement in between.
            sSQL = sSQL & " SET " & sCreditorPaymentBulkID & " = @@IDENTITY " & vbNewLine & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Counterpart of GetSQL_InsertCreditorPayment_Bulk for an existing row, with the same
    ''' inversion of bIsCommit into the pre-payment flag.
    ''' </summary>
    Public Shared Function GetSQL_UpdateCreditorPayment_Bulk(ByVal typCreditorPayment_Bulk As LANTAVIA.Entities.cls_FMS_CreditorPayment_Bulk, ByVal bIsCommit As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            ' No @CreditorPaymentBulkID is declared here; SQL appended after this text must use
            ' the entity's known ID instead.
            sSQL = GetSQL_Update_FMS_CreditorPayment_Bulk(typCreditorPayment_Bulk, Not bIsCommit, typConnection) & vbNewLine & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Loads one bulk payment by primary key through the search-clause overload below. VB picks
    ''' this overload because the first argument is a Long.
    ''' </summary>
    Public Shared Function GetFMS_CreditorPayment_Bulk(ByVal lFMS_CreditorPayment_BulkID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_FMS_CreditorPayment_Bulk

        Dim typFMS_CreditorPayment_Bulk As New LANTAVIA.Entities.cls_FMS_CreditorPayment_Bulk

        Try
            typFMS_CreditorPayment_Bulk = GetFMS_CreditorPayment_Bulk(" WHERE [ID] = " & lFMS_CreditorPayment_BulkID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typFMS_CreditorPayment_Bulk
    End Function

    ''' <summary>
    ''' Runs the base SELECT with the given clause and maps only the first returned row. An empty
    ''' result or a failed query gives a default entity, so callers should check its ID before
    ''' relying on it.
    ''' </summary>
    Public Shared Function GetFMS_CreditorPayment_Bulk(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_FMS_CreditorPayment_Bulk

        Dim typFMS_CreditorPayment_Bulk As New LANTAVIA.Entities.cls_FMS_CreditorPayment_Bulk
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_CreditorPayment_Bulk(typConnection, sSearchClause)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Populate is called without lRow, so a clause that matches several rows silently uses
            ' row 0.
            typFMS_CreditorPayment_Bulk = Populate_FMS_CreditorPayment_Bulk(dtsDataset, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typFMS_CreditorPayment_Bulk
    End Function

    ''' <summary>
    ''' Builds the query behind the transaction grid. It returns the open creditor transactions for
    ''' the chosen creditor or group, limited to the given payment types and dates, with each row's
    ''' share of the given bulk payment already filled in. eType is accepted but does not change the
    ''' SQL. If building fails, an empty string is returned.
    ''' </summary>
    Private Shared Function GetSQL_LoadCreditorTxnToGrid(ByVal eType As eSearchCreditorTxnType, ByVal lCreditorID As Long, ByVal lCreditorGroupID As Long, ByVal lBulkPaymentID As Long, ByVal dteUpToDate As Date, ByVal lPaymentTypeID() As Long _
                                                         , ByVal dtpPaymentDate As Date, ByVal bViewMode As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim sWhere As String = ""

            ' A Long compared with Nothing tests for 0. The five IDs are loaded only while the
            ' invoice ID is still 0, so if that lookup returns 0 the lookups run again on the next
            ' call.
            If _lCreditorDocTypeID_Invoice = Nothing Then
                _lCreditorDocTypeID_Invoice = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.Financials, 8)
                _lCreditorDocTypeID_CreditorPayment = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.Financials, 7)
                _lCreditorDocTypeID_UnAllocatedPayment = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.Financials, 9)
                _lCreditorDocTypeID_CreditorJournal = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.Financials, 11)
                _lCreditorDocTypeID_InitialLoad = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.Financials, 14)
            End If

            ' The outer filter keeps transactions whose GLPeriodID_FullyPaid_Allocated is below 1.
            ' It also requires each row to be the one the correlated subquery picks for its
            ' document.
            sWhere += " WHERE " & vbNewLine
            sWhere &= " [GLPeriodID_FullyPaid_Allocated] < 1 " & vbNewLine

            ' The subquery takes, for the row's document reference and type, the latest
            ' transaction by RecordDate and then ID that passes the filters. The outer row is kept
            ' only if it is that one, so each document appears at most once, as its most recent
            ' qualifying transaction.
            sWhere &= " AND CRD_TXN.ID = (" & vbNewLine
            sWhere &= "       SELECT TOP 1 CurTrans.ID "
            sWhere &= "       FROM " & vbNewLine
            sWhere &= "         FMS_CreditorTransaction AS CurTrans" & vbNewLine
            sWhere &= " WHERE "
            ' CRD here is the outer query's Creditor alias, so the payment type and group filters
            ' apply to the creditor of the outer transaction.
            sWhere &= " CRD.[PaymentTypeID] IN ("

            ' The IDs are written with a trailing ", " each. For {3, 5} the text is "3, 5, " and
            ' the Remove below strips the last two characters, leaving "3, 5". A Nothing array
            ' throws here, and the Catch reports it and returns an empty string.
            If lPaymentTypeID.Length > 0 Then
                For i As Integer = 0 To lPaymentTypeID.Length - 1
                    sWhere &= lPaymentTypeID(i) & ", "
                Next
                ' Remove is only reached when at least one ID was written, so the string always
                ' ends with ", " at this point.
                sWhere = sWhere.Remove(sWhere.Length - 2, 2)
            Else
                ' An empty array gives IN (-1), so the clause stays valid SQL.
                sWhere &= "-1"
            End If

            sWhere &= ")"

            ' A creditor ID or group ID of 0 or less means no filter on that field.
            If lCreditorID > 0 Then
                sWhere &= " AND " & vbNewLine
                sWhere &= " CurTrans.[CreditorID] = " & lCreditorID & vbNewLine
            End If

            If lCreditorGroupID > 0 Then
                sWhere &= " AND " & vbNewLine
                sWhere &= " CRD.CreditorGroupID = " & lCreditorGroupID & vbNewLine
            End If

            ' View mode shows only transactions that already have a line in this bulk payment,
            ' using the PRE_CreditorPayment join below.
            If bViewMode = True Then
                sWhere &= " AND " & vbNewLine
                sWhere = sWhere & " [PRE_CreditorPayment].ID IS NOT NULL " & vbNewLine
            End If

            ' The date is moved to 23:59:59 so that a "<=" comparison includes the whole day. A
            ' transaction recorded at 14:30 on that day passes, but it would fail against
            ' midnight.
            If gcmlFunction.ValidDate(dtpPaymentDate) Then
                dtpPaymentDate = New Date(dtpPaymentDate.Year, dtpPaymentDate.Month, dtpPaymentDate.Day, 23, 59, 59)
                sWhere &= " AND " & vbNewLine
                sWhere = sWhere & " CurTrans.[RecordDate] <= " & typConnection.dbcConnector.Date2SQL(dtpPaymentDate) & vbNewLine
            End If

            If gcmlFunction.ValidDate(dteUpToDate) Then
                dteUpToDate = New Date(dteUpToDate.Year, dteUpToDate.Month, dteUpToDate.Day, 23, 59, 59)
                sWhere &= " AND " & vbNewLine
                sWhere = sWhere & " CurTrans.[DueDate] <= " & typConnection.dbcConnector.Date2SQL(dteUpToDate) & vbNewLine
            End If

            ' These two conditions tie the subquery to the outer row's document; without them the
            ' TOP 1 would be chosen across all documents.
            sWhere &= "         AND CurTrans.DocumentReferenceID = CRD_TXN.DocumentReferenceID "
            sWhere &= "         AND Curtrans.DocumentTypeID = CRD_TXN.DocumentTypeID "
            sWhere &= "       ORDER BY CurTrans.RecordDate DESC,CurTrans.ID DESC"
            sWhere &= ")"

            ' Looks up the cash payment type's description once per batch, in the current language
            ' with a fallback to the base description. It is used below to label rows whose
            ' creditor payment type has no Param row.
            sSQL = " DECLARE @CashDescription AS NVARCHAR(4000) " & vbNewLine
            sSQL = sSQL & " SET @CashDescription = "
            sSQL = sSQL & " ( SELECT " & vbNewLine
            sSQL = sSQL & "       CASE WHEN [Param_ML].ID IS NULL THEN "
            sSQL = sSQL & "           [Param].Description " & vbNewLine
            sSQL = sSQL & "       ELSE " & vbNewLine
            sSQL = sSQL & "           [Param_ML].Description " & vbNewLine
            sSQL = sSQL & "       END " & vbNewLine
            sSQL = sSQL & "   FROM [Param] LEFT JOIN [Param_ML] ON Param.ID = Param_ML.ParamID AND Param_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " WHERE Param.[ID] = " & clsPayment.PaymentTypeVar(typConnection).lPaymentTypeID_Cash & vbNewLine
            sSQL = sSQL & " ) " & vbNewLine
            ' Sets the variable to '' when no cash description is found, so that the concatenation
            ' with ' *** ' below does not give NULL.
            sSQL = sSQL & " IF (@CashDescription IS NULL) SET @CashDescription = '' " & vbNewLine
            sSQL = sSQL & " " & vbNewLine & vbNewLine

            sSQL = sSQL & " SELECT" & vbTab & vbNewLine
            sSQL = sSQL & "     CRD_TXN.[ID] AS [ID] " & vbNewLine
            sSQL = sSQL & "   , CRD_TXN.[CreditorID] AS [CreditorID] " & vbNewLine
            sSQL = sSQL & "   , [CRD].PaymentTypeID AS [PaymentTypeID]" & vbNewLine
            ' If the creditor's payment type matches no Param row, the row is labelled with the
            ' cash description plus ' *** '. Otherwise the localised payment type description is
            ' shown.
            sSQL = sSQL & " " & vbTab & ", CASE WHEN [PmtType].ID IS NULL THEN " & vbNewLine
            sSQL = sSQL & "       @CashDescription + ' *** '" & vbNewLine
            sSQL = sSQL & "     ELSE " & vbNewLine
            sSQL = sSQL & " " & vbTab & "    CASE WHEN [PmtType_ML].ID IS NULL THEN " & vbNewLine
            sSQL = sSQL & "           [PmtType].Description " & vbNewLine
            sSQL = sSQL & "       ELSE " & vbNewLine
            sSQL = sSQL & "           [PmtType_ML].Description " & vbNewLine
            sSQL = sSQL & "       END " & vbNewLine
            sSQL = sSQL & "     END " & vbNewLine
            sSQL = sSQL & "     AS [PaymentType]" & vbNewLine
            sSQL = sSQL & "   , CRD.[Name] AS [Creditor] " & vbNewLine
            sSQL = sSQL & "   , CRD.[Code] AS [CreditorCode] " & vbNewLine
            sSQL = sSQL & "   , '' AS [LineNo]" & vbNewLine
            ' The reference comes from whichever source document joined: invoice number,
            ' unallocated payment number, journal number or initial-load reference, in that order.
            ' A missed LEFT JOIN gives a NULL ID, which fails "> 0" and falls through to the next
            ' case.
            sSQL = sSQL & " " & vbTab & ", CASE WHEN [INV].ID > 0 THEN " & vbNewLine
            sSQL = sSQL & "       [INV].InvoiceNo " & vbNewLine

            sSQL = sSQL & " " & vbTab & "  WHEN [CRE_PAY].ID > 0 THEN " & vbNewLine
            sSQL = sSQL & "       [CRE_PAY].PaymentNo " & vbNewLine

            sSQL = sSQL & "     WHEN [Journal].[ID] > 0 THEN " & vbNewLine
            sSQL = sSQL & "       [Journal].[JournalNo] " & vbNewLine

            sSQL = sSQL & "     WHEN [InitialLoad].[ID] > 0 THEN " & vbNewLine
            sSQL = sSQL & "       [InitialLoad].[Reference] " & vbNewLine
            sSQL = sSQL & "     ELSE " & vbNewLine
            sSQL = sSQL & "       '' " & vbNewLine
            sSQL = sSQL & "     END " & vbNewLine
            sSQL = sSQL & "     AS [Reference] " & vbNewLine
            sSQL = sSQL & " " & vbTab & ", CASE WHEN [PRE_CreditorPayment].PaymentReference IS NULL THEN " & vbNewLine
            sSQL = sSQL & "       '' " & vbNewLine
            sSQL = sSQL & "     ELSE " & vbNewLine
            sSQL = sSQL & "       [PRE_CreditorPayment].PaymentReference " & vbNewLine
            sSQL = sSQL & "     END " & vbNewLine
            sSQL = sSQL & "   AS [PaymentReference] " & vbNewLine
            sSQL = sSQL & "   , CRD_TXN.TransactionDate AS [TransactionDate]" & vbNewLine
            sSQL = sSQL & "   , CRD_TXN.OriginalDate AS [OriginalDate]" & vbNewLine
            sSQL = sSQL & "   , CRD_TXN.DueDate AS [DueDate] " & vbNewLine
            sSQL = sSQL & "   , CRD_TXN.RecordDate " & vbNewLine
            sSQL = sSQL & " " & vbTab & ", CASE WHEN [DOC_TYP_ML].ID IS NULL THEN " & vbNewLine
            sSQL = sSQL & "       [DOC_TYP].Description " & vbNewLine
            sSQL = sSQL & "     ELSE " & vbNewLine
            sSQL = sSQL & "       [DOC_TYP_ML].Description " & vbNewLine
            sSQL = sSQL & "     END " & vbNewLine
            sSQL = sSQL & "     AS [DocType]" & vbNewLine
            sSQL = sSQL & " " & vbTab & ", [OriginalAmount]" & vbNewLine
            sSQL = sSQL & " " & vbTab & ", CRD_TXN.[ClosingBalanceAmount] AS [BalanceOutstanding]" & vbNewLine
            sSQL = sSQL & " " & vbTab & ", CRD_TXN.[OriginalDate] AS [OriginalDate]" & vbNewLine
            ' Transactions with a line in this bulk payment show that line's AmountPaid as already
            ' allocated; all others show 0.00.
            sSQL = sSQL & " " & vbTab & ", CASE WHEN [PRE_CreditorPayment].ID IS NULL THEN " & vbNewLine
            sSQL = sSQL & "       0.00 " & vbNewLine
            sSQL = sSQL & "     ELSE " & vbNewLine
            sSQL = sSQL & "       [PRE_CreditorPayment].AmountPaid " & vbNewLine
            sSQL = sSQL & "     END " & vbNewLine
            sSQL = sSQL & "     AS [AmountPaid_Allocated]" & vbNewLine
            sSQL = sSQL & "   , 0 AS [WithholdingTaxAmount]" & vbNewLine
            ' NewBalance is the closing balance minus what this bulk pays. For a closing balance
            ' of 500.00 with a bulk line of 200.00 it is 300.00; with no line it stays 500.00.
            sSQL = sSQL & " " & vbTab & ", CASE WHEN [PRE_CreditorPayment].ID IS NULL THEN " & vbNewLine
            sSQL = sSQL & "       CRD_TXN.[ClosingBalanceAmount] " & vbNewLine
            sSQL = sSQL & "     ELSE " & vbNewLine
            sSQL = sSQL & "       CRD_TXN.[ClosingBalanceAmount] - [PRE_CreditorPayment].AmountPaid " & vbNewLine
            sSQL = sSQL & "     END " & vbNewLine
            sSQL = sSQL & " " & vbTab & "  AS [NewBalance]" & vbNewLine
            ' Select is 1 for transactions already in the bulk payment, so the grid opens with
            ' them ticked.
            sSQL = sSQL & " " & vbTab & ", CASE WHEN [PRE_CreditorPayment].ID IS NULL THEN " & vbNewLine
            sSQL = sSQL & "       " & 0 & vbNewLine
            sSQL = sSQL & "     ELSE " & vbNewLine
            sSQL = sSQL & "       " & 1 & vbNewLine
            sSQL = sSQL & "     END " & vbNewLine
            sSQL = sSQL & " " & vbTab & "  AS [Select]" & vbNewLine
            sSQL = sSQL & " " & vbTab & ", CRD_TXN.DocumentTypeID AS [DocRefTypeID]" & vbNewLine
            sSQL = sSQL & " " & vbTab & ", CRD_TXN.DocumentReferenceID AS [DocRefID]" & vbNewLine
            sSQL = sSQL & "   , CASE WHEN INV.ID IS NULL THEN " & vbNewLine
            sSQL = sSQL & "         '' " & vbNewLine
            sSQL = sSQL & "   ELSE " & vbNewLine
            sSQL = sSQL & "       ISNULL(P_Approved_ML.Description, P_Approved.Description) " & vbNewLine
            sSQL = sSQL & "   END AS PaymentApprovedDesc " & vbNewLine
            sSQL = sSQL & "   , ApprovedByUser.UserName AS PaymentApprovedBy " & vbNewLine
            sSQL = sSQL & "   , INV.WhenApproved AS PaymentWhenApproved " & vbNewLine
            sSQL = sSQL & " FROM " & vbNewLine
            sSQL = sSQL & " " & vbTab & "[FMS_CreditorTransaction] AS [CRD_TXN]" & vbNewLine
            sSQL = sSQL & " " & vbTab & "LEFT JOIN [Param]                       AS [DOC_TYP]                ON [CRD_TXN].DocumentTypeID = DOC_TYP.ID" & vbNewLine
            sSQL = sSQL & " " & vbTab & "LEFT JOIN [Param_ML]                    AS [DOC_TYP_ML]             ON ([DOC_TYP].ID = DOC_TYP_ML.ParamID AND [DOC_TYP_ML].LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbNewLine
            ' Each document join also checks the transaction's DocumentTypeID against its cached
            ' parameter ID. This keeps a reference ID from being matched against the wrong
            ' document table.
            sSQL = sSQL & " " & vbTab & "LEFT JOIN [FMS_CreditorInvoice]         AS [INV]                    ON ([CRD_TXN].DocumentReferenceID = INV.ID AND CRD_TXN.DocumentTypeID = " & _lCreditorDocTypeID_Invoice & " )" & vbNewLine
            ' Derived table of the payment lines under headers that belong to this bulk payment.
            ' It is joined on document type and reference ID, so if two lines in the bulk point to
            ' the same document, the transaction row appears once for each.
            sSQL = sSQL & " " & vbTab & "LEFT JOIN "
            sSQL = sSQL & " " & vbTab & "( " & vbNewLine
            sSQL = sSQL & " " & vbTab & "SELECT " & vbNewLine
            sSQL = sSQL & " " & vbTab & "    [PRE_CreditorPayment].* " & vbNewLine
            sSQL = sSQL & " " & vbTab & "FROM " & vbNewLine
            sSQL = sSQL & " " & vbTab & "    [FMS_CreditorPaymentsHeader]  AS [CRH] " & vbNewLine
            sSQL = sSQL & " " & vbTab & "    INNER JOIN [FMS_CreditorPaymentsLines]   AS [PRE_CreditorPayment]    ON (CRH.ID = [PRE_CreditorPayment].CreditorPaymentsHeaderID ) " & vbNewLine
            ' With lBulkPaymentID 0 or below, "> 0" fails for every header, so no lines join,
            ' every AmountPaid_Allocated is 0.00 and Select is 0.
            sSQL = sSQL & "   WHERE (CRH.BulkPaymentID  > 0 AND CRH.BulkPaymentID = " & lBulkPaymentID & ") " & vbNewLine
            sSQL = sSQL & " " & vbTab & ") AS [PRE_CreditorPayment]" & vbNewLine
            sSQL = sSQL & " " & vbTab & "ON ([CRD_TXN].DocumentTypeID = PRE_CreditorPayment.DocRefTypeID AND [CRD_TXN].DocumentReferenceID = [PRE_CreditorPayment].DocRefID ) " & vbNewLine
            sSQL = sSQL & " " & vbTab & "LEFT JOIN [FMS_CreditorPaymentsHeader]  AS [CRE_PAY]                ON ([CRD_TXN].DocumentReferenceID = [CRE_PAY].ID AND  CRD_TXN.DocumentTypeID = " & _lCreditorDocTypeID_UnAllocatedPayment & ") " & vbNewLine
            sSQL = sSQL & " " & vbTab & "LEFT JOIN [FMS_CreditorJournal]         AS [Journal]                ON ([CRD_TXN].DocumentReferenceID = [Journal].ID AND  CRD_TXN.DocumentTypeID = " & _lCreditorDocTypeID_CreditorJournal & ") " & vbNewLine
            sSQL = sSQL & "   LEFT JOIN [FMS_CreditorInitialLoad]     AS [InitialLoad]            ON ([CRD_TXN].DocumentReferenceID = [InitialLoad].[ID] AND CRD_TXN.DocumentTypeID = " & _lCreditorDocTypeID_InitialLoad & " ) " & vbNewLine
            sSQL = sSQL & " " & vbTab & "LEFT JOIN [Creditor]                    AS [CRD]                    ON CRD_TXN.CreditorID = CRD.ID " & vbNewLine
            ' A creditor PaymentTypeID of 0 is replaced by the "unspecified" payment type before
            ' joining Param, so such creditors still get a type description.
            sSQL = sSQL & " " & vbTab & "LEFT JOIN [Param]                       AS [PmtType]                ON ( CASE WHEN [CRD].PaymentTypeID = 0 THEN " & clsPayment.PaymentTypeVar(typConnection).lPaymentTypeID_Unspecified & " ELSE [CRD].PaymentTypeID END = PmtType.ID ) " & vbNewLine
            sSQL = sSQL & " " & vbTab & "LEFT JOIN [Param_ML]                    AS [PmtType_ML]             ON ([PmtType].ID = PmtType_ML.ParamID AND [PmtType_ML].LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbNewLine
            sSQL = sSQL & "   LEFT JOIN Param AS P_Approved ON P_Approved.Param = 'YESNO' AND P_Approved.NumField1 = INV.PaymentApprovedFlag " & vbNewLine
            ' The approval-flag description uses sysInfo's language ID, while the other language
            ' joins use the connection handler's current language.
            sSQL = sSQL & "   LEFT JOIN Param_ML AS P_Approved_ML ON P_Approved_ML.ParamID = P_Approved.ID AND P_Approved_ML.LanguageID = " & sysInfo.CurrentLanguageID & vbNewLine
            sSQL = sSQL & "   LEFT JOIN [User] AS ApprovedByUser ON ApprovedByUser.ID = INV.ApprovedByID " & vbNewLine
            sSQL = sSQL & sWhere
            sSQL = sSQL & " ORDER BY PaymentType, CRD.Name, CRD_TXN.[OriginalDate] "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        ' The final SQL, or an empty string after a failure, is written to debug output on every
        ' call.
        clsCommonFunctions.DebugWriteline("clsCreditorPayment_Bulk(688)" & sSQL)

        Return sSQL
    End Function

    ''' <summary>
    ''' Fills the grid with the transaction rows for the given filters. It returns True whenever no
    ''' exception escapes, including the case where the query failed and the grid was cleared, so
    ''' the return value does not show whether rows were loaded.
    ''' </summary>
    Public Shared Function LoadCreditorTxnToGrid(ByVal eType As eSearchCreditorTxnType, ByRef grdGrid As LANTAVIAGrid.XtraDBGrid, ByVal lCreditorID As Long, ByVal lCreditorGroupID As Long, ByVal lBulkPaymentID As Long _
                                         , ByVal dteUpToDate As Date, ByVal lPaymentTypeID() As Long, ByVal dtpPaymentDate As Date, ByVal bViewMode As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try

            Dim dvDataView As DataView = GetCreditorTxnDataSet(eType, lCreditorID, lCreditorGroupID, lBulkPaymentID, dteUpToDate, lPaymentTypeID, dtpPaymentDate, bViewMode, typConnection)
            ' A DataView with no Table means GetCreditorTxnDataSet did not get data back. That
            ' happens when the query failed, an exception was caught, or eType was neither Normal
            ' nor Refresh.
            If dvDataView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                grdGrid.DataSource = Nothing
            Else
                grdGrid.DataSource = dvDataView
            End If

            ' bOK is set after either branch, so a reported load failure still returns True.
            bOK = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Runs the grid query for the search type. Normal and Refresh build and run the same SQL; any
    ''' other eType returns a DataView with no Table.
    ''' </summary>
    Private Shared Function GetCreditorTxnDataSet(ByVal eType As eSearchCreditorTxnType, ByVal lCreditorID As Long, ByVal lCreditorGroupID As Long, ByVal lBulkPaymentID As Long _
                                         , ByVal dteUpToDate As Date, ByVal lPaymentTypeID() As Long, ByVal dtpPaymentDate As Date, ByVal bViewMode As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView
        Dim dvDataView As New DataView
        Try

            Dim sSQL As String = ""


            ' Both cases pass eType on, but GetSQL_LoadCreditorTxnToGrid does not branch on it, so
            ' the two results are identical.
            Select Case eType
                Case eSearchCreditorTxnType.Normal
                    sSQL = GetSQL_LoadCreditorTxnToGrid(eType, lCreditorID, lCreditorGroupID, lBulkPaymentID, dteUpToDate, lPaymentTypeID, dtpPaymentDate, bViewMode, typConnection)
                    dvDataView = typConnection.dbcConnector.GetDataView(sSQL)

                Case eSearchCreditorTxnType.Refresh

                    sSQL = GetSQL_LoadCreditorTxnToGrid(eType, lCreditorID, lCreditorGroupID, lBulkPaymentID, dteUpToDate, lPaymentTypeID, dtpPaymentDate, bViewMode, typConnection)
                    dvDataView = typConnection.dbcConnector.GetDataView(sSQL)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return dvDataView
    End Function

    ''' <summary>
    ''' Builds an empty table with the grid's column schema, so the transaction grid can be bound
    ''' before any search runs. The column names and types match the aliases of the grid query; that
    ''' query also returns WithholdingTaxAmount and the approval columns, which are not defined
    ''' here.
    ''' </summary>
    Public Shared Function GetInitialisedDataview(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView
        Dim dstDataset As New DataSet
        Try

            ' The DataSet is new, so the "Table" lookup always returns Nothing and the table is
            ' always added.
            If dstDataset.Tables("Table") Is Nothing Then dstDataset.Tables.Add("Table")


            With dstDataset.Tables("Table").Columns
                .Add("ID", GetType(Long))
                .Add("LineNo", GetType(String))
                .Add("PaymentType", GetType(String))
                .Add("DocType", GetType(String))
                .Add("Creditor", GetType(String))
                .Add("CreditorCode", GetType(String))
                .Add("TransactionDate", GetType(Date))
                .Add("RecordDate", GetType(Date))
                .Add("Reference", GetType(String))
                .Add("PaymentReference", GetType(String))
                .Add("OriginalAmount", GetType(Decimal))
                .Add("BalanceOutstanding", GetType(Decimal))
                .Add("AmountPaid_Allocated", GetType(Decimal))
                .Add("NewBalance", GetType(Decimal))
                .Add("Select", GetType(Integer))
                .Add("CreditorID", GetType(Long))
                .Add("DocRefTypeID", GetType(Long))
                .Add("DocRefID", GetType(Long))
                .Add("OriginalDate", GetType(Date))
                .Add("DueDate", GetType(Date))
                .Add("PaymentTypeID", GetType(Long))
            End With

            ' SetDefault is applied after all columns exist, so it sees the full schema.
            gcmlFunction.SetDefault(dstDataset, "Table")


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return New DataView(dstDataset.Tables(0))
    End Function

    ''' <summary>
    ''' Empty-table counterpart for the summary grid, with the columns of
    ''' GetSQL_CreditorTxnSummary's outer SELECT except StatusDesc.
    ''' </summary>
    Public Shared Function GetInitialisedDataview_Summary(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView
        Dim dstDataset As New DataSet
        Try

            If dstDataset.Tables("Table") Is Nothing Then dstDataset.Tables.Add("Table")


            With dstDataset.Tables("Table").Columns
                .Add("ID", GetType(Long))
                .Add("CreditorID", GetType(Long))
                .Add("CreditorCode", GetType(String))
                .Add("Creditor", GetType(String))
                .Add("PaymentType", GetType(String))
                .Add("Reference", GetType(String))
                .Add("ChequeNo", GetType(String))
                .Add("TotalPayment", GetType(Decimal))
                .Add("PaymentTypeID", GetType(Long))
                .Add("ChequeID", GetType(Long))
                .Add("Valid", GetType(Long))
            End With

            gcmlFunction.SetDefault(dstDataset, "Table")


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return New DataView(dstDataset.Tables(0))
    End Function

    ''' <summary>
    ''' Binds the summary of one bulk payment to the grid. Returns True unless an exception escapes;
    ''' an empty or failed query still binds the returned DataView.
    ''' </summary>
    Public Shared Function LoadCreditorTxnSummaryToGrid(ByRef grdGrid As LANTAVIAGrid.XtraDBGrid _
                                         , ByVal lBulkPaymentID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try

            ' A Long equals Nothing when it is 0, so an unsaved bulk payment is queried as -1.
            ' This way the summary does not list headers whose BulkPaymentID is 0.
            If lBulkPaymentID = Nothing Then lBulkPaymentID = -1
            grdGrid.DataSource = GetCreditorTxnSummary(lBulkPaymentID, typConnection)

            bOK = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Returns, without running it, the SQL that undoes the headers and lines saved under a bulk
    ''' payment. First it rolls back the bulk's cheques to the Current cheque status, then it
    ''' deletes the lines, then the headers. Lines are removed before headers because they refer to
    ''' the header ID. On failure whatever text was built so far is returned.
    ''' </summary>
    Public Shared Function RollbackPreBulkPayment_Lines(ByVal lBulkPaymentID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' The Current cheque status is resolved to its ID here, so the rollback SQL can set
            ' cheques back to that status.
            Dim typChequeStatus As New clsChequeStatus.cls_ChequeStatusInfo(eChequeStatus.Current, typConnection)

            ' The three pieces are concatenated directly, so each builder must return text that
            ' ends cleanly enough to be followed by the next statement.
            sSQL = clsCreditorPayment.GetSQL_RollbackCheque_WithBulkPaymentID(lBulkPaymentID, typChequeStatus.ID, typConnection)
            sSQL = sSQL & clsCreditorPaymentsLines.GetSQL_Delete_FMS_CreditorPaymentsLines_WithBulkPaymentID(lBulkPaymentID, typConnection)
            sSQL = sSQL & clsCreditorPaymentsHeader.GetSQL_Delete_FMS_CreditorPaymentsHeader_WithBulkPaymentID(lBulkPaymentID, typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Removes a pre-payment bulk completely: its cheques, lines and headers, then the bulk row
    ''' itself, all sent as one batch through CompleteTransaction. Returns that call's result, or
    ''' False if an exception occurs.
    ''' </summary>
    Public Shared Function RollbackPreBulkPayment(ByVal lBulkPaymentID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = RollbackPreBulkPayment_Lines(lBulkPaymentID, typConnection)
            sSQL = sSQL & GetSQL_Delete_FMS_CreditorPayment_Bulk(lBulkPaymentID, typConnection)
            ' The bulk row's DELETE is appended last, after the rows that refer to it, so the
            ' whole rollback runs in one call.
            bOK = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Returns SQL that adjusts a bulk payment's stored total by a signed amount. If the total then
    ''' comes to exactly zero, the status is set back to Current.
    ''' </summary>
    Public Shared Function GetSQL_UpdateBulkPaymentAmount(ByVal lBulkPaymentID As Long, ByVal decAmountToBeAdded As Decimal, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim typPaymentStatus As New clsPaymentStatusVar(typConnection)

            sSQL = "  UPDATE [FMS_CreditorPayment_Bulk] "
            ' The total is adjusted inside SQL as TotalAmount + amount, so the stored value is
            ' read at execution time. Passing -150 to a total of 150 leaves 0.
            sSQL = sSQL & " SET TotalAmount = TotalAmount + " & decAmountToBeAdded
            sSQL = sSQL & " WHERE [ID] = " & lBulkPaymentID & vbNewLine

            ' The second UPDATE runs after the first and sees the new total. Only a total of
            ' exactly 0 resets the status, so a total left at 0.01 keeps its status.
            sSQL = sSQL & "  UPDATE [FMS_CreditorPayment_Bulk] "
            sSQL = sSQL & " SET [StatusID] = " & typPaymentStatus.GetValue(ePaymentStatus.Current)
            sSQL = sSQL & " WHERE ([ID] = " & lBulkPaymentID & " AND [TotalAmount] = 0) " & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Reads the stored PaymentNo of one bulk row. The parameter is matched against
    ''' FMS_CreditorPayment_Bulk.ID. Returns an empty string when no row matches or on error. A
    ''' pre-payment's PaymentNo is empty, so an empty result does not by itself mean the row is
    ''' missing.
    ''' </summary>
    Public Shared Function GetPaymentNo(ByVal lCreditorPaymentID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sPaymentNo As String = ""
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT [PaymentNo] FROM FMS_CreditorPayment_Bulk WHERE [ID] = " & lCreditorPaymentID
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' An empty result leaves sPaymentNo as "". Only a connector error is reported to the
            ' handler.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case TrueFalseErrorType.False : sPaymentNo = dstDataset.Tables(0).Rows(0).Item("PaymentNo").ToString
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sPaymentNo
    End Function

    ''' <summary>
    ''' Counterpart of GetPaymentNo for FolioNo. Committed payments store an empty folio, so an
    ''' empty result is also normal for them.
    ''' </summary>
    Public Shared Function GetFolioNo(ByVal lCreditorPaymentID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sFolioNo As String = ""
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT [FolioNo] FROM FMS_CreditorPayment_Bulk WHERE [ID] = " & lCreditorPaymentID
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case TrueFalseErrorType.False : sFolioNo = dstDataset.Tables(0).Rows(0).Item("FolioNo").ToString
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sFolioNo
    End Function

End Class
