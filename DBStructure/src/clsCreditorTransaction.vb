' Each document's rows form a running balance ordered by RecordDate and then ID. A row's opening
' balance is the closing balance of the row before it, and its closing balance adds its own
' amount. GetSQL_Insert_CreditorTransaction works out both balances inside SQL from the latest row
' on or before the new row's date. GetSQL_UpdateForwardTransactions shifts rows dated later by the
' same amount, so a back-dated insert needs both in one batch. GetCreditorTransaction reads a
' day's balance row through Populate_CreditorTransaction.
' GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid uses the sum of the amounts to mark whether the
' document is settled.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' Creditor ledger transactions ([FMS_CreditorTransaction]): one row a movement of a document
''' (invoice, journal, payment), each carrying the document's balance before and after it.
''' </summary>
Public Class clsCreditorTransaction

    ''' <summary>
    ''' Row lRow of a select of [FMS_CreditorTransaction]; an empty or failed dataset gives an empty
    ''' transaction.
    ''' </summary>
    Public Shared Function Populate_CreditorTransaction(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_CreditorTransaction
        ' Returned as is on empty or failed data, so callers get zeros and default dates rather
        ' than Nothing.
        Dim typTxn As New cls_CreditorTransaction
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' A lRow past the last row throws before any field is set, and the catch still
                    ' returns the empty transaction.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' Val of ToString turns DBNull into 0 instead of throwing, for every
                        ' numeric column read here.
                        typTxn.TransactionTypeID = CLng(Val(.Item("TransactionTypeID").ToString))
                        typTxn.DocumentTypeID = CLng(Val(.Item("DocumentTypeID").ToString))
                        typTxn.DocumentReferenceID = CLng(Val(.Item("DocumentReferenceID").ToString))
                        typTxn.CreditorID = CLng(Val(.Item("CreditorID").ToString))
                        ' Date columns are set only when not null, so a null date keeps the
                        ' object's default value.
                        If Not IsDBNull(.Item("OriginalDate")) Then typTxn.OriginalDate = CDate(.Item("OriginalDate"))
                        If Not IsDBNull(.Item("RecordDate")) Then typTxn.RecordDate = CDate(.Item("RecordDate"))
                        typTxn.TransactionAmount = Val(.Item("TransactionAmount").ToString)
                        If Not IsDBNull(.Item("DueDate")) Then typTxn.DueDate = CDate(.Item("DueDate"))
                        typTxn.GLPeriodID = CLng(Val(.Item("GLPeriodID").ToString))
                        typTxn.OriginalAmount = Val(.Item("OriginalAmount").ToString)
                        typTxn.OpeningBalanceAmount = Val(.Item("OpeningBalanceAmount").ToString)
                        typTxn.ClosingBalanceAmount = Val(.Item("ClosingBalanceAmount").ToString)
                        typTxn.PaymentTypeID = CLng(Val(.Item("PaymentTypeID").ToString))
                        typTxn.PaymentReferenceID = CLng(Val(.Item("PaymentReferenceID").ToString))
                        typTxn.GLPeriodID_FullyPaid_Allocated = CLng(Val(.Item("GLPeriodID_FullyPaid_Allocated").ToString))
                        ' Flags are stored as numbers and cast straight to YesNoType.
                        typTxn.AutoAllocation = CType(CInt(Val(.Item("AutoAllocation").ToString)), YesNoType)
                        typTxn.IsReversed = CType(CInt(Val(.Item("IsReversed").ToString)), YesNoType)
                        typTxn.CurrencyID = CLng(Val(.Item("CurrencyID").ToString))
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTxn
    End Function

    ''' <summary>
    ''' The row that holds the document's balance at the end of dteDate: the latest on or before that
    ''' day (ID breaks ties); an empty transaction when none.
    ''' </summary>
    Public Shared Function GetCreditorTransaction(ByVal lDocTypeID As Long, ByVal lDocRefID As Long, ByVal dteDate As Date, ByVal typConnection As IConnectionVars) As cls_CreditorTransaction
        Dim sSQL As String = "SELECT TOP 1 * FROM [FMS_CreditorTransaction] "
        ' Moving the bound to 23:59:59 takes in rows recorded at any time on dteDate, such as one
        ' stamped 15:00 that day.
        Dim dteEndOfDay As New Date(dteDate.Year, dteDate.Month, dteDate.Day, 23, 59, 59)
        sSQL &= " WHERE [DocumentTypeID] = @DocTypeID AND [DocumentReferenceID] = @DocRefID"
        sSQL &= " AND [RecordDate] <= @RecordDate"
        sSQL &= " ORDER BY [RecordDate] DESC, [ID] DESC"
        ' Dates in 1900 or earlier, such as Date.MinValue, bind NULL; RecordDate <= NULL matches
        ' no row, so the result is an empty transaction.
        Dim htParameters As New Hashtable From {{"@DocTypeID", lDocTypeID}, {"@DocRefID", lDocRefID}, {"@RecordDate", If(dteEndOfDay.Year > 1900, CObj(dteEndOfDay), DBNull.Value)}}
        ' Only row 0, the top of the descending sort, is read.
        Return Populate_CreditorTransaction(typConnection.dbcConnector.GetDataSet(sSQL, "Table", htParameters), typConnection)
    End Function

    ''' <summary>
    ''' A single-row INSERT ... SELECT whose balances come from the document's latest row on or
    ''' before RecordDate (opening 0 for its first row). sSQL_PaymentRefID / sSQL_DocRefID, when not
    ''' empty, are SQL expressions put in place of the object's reference IDs.
    ''' </summary>
    Public Shared Function GetSQL_Insert_CreditorTransaction(ByVal typTxn As cls_CreditorTransaction, ByVal typConnection As IConnectionVars, Optional ByVal sSQL_PaymentRefID As String = "", Optional ByVal sSQL_DocRefID As String = "") As String
        Dim sSQL As String = ""
        Try
            With typTxn
                Dim ciInv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
                ' sSQL_DocRefID can be any SQL expression evaluated when the batch runs, such as a
                ' variable set earlier in it. It is used both in the inserted column and in the
                ' balance subquery, so the two agree.
                Dim sDocRef As String = If(sSQL_DocRefID = "", CStr(.DocumentReferenceID), sSQL_DocRefID)
                ' The subquery runs before the new row exists, so it never reads itself; ISNULL
                ' gives 0 as the opening balance of a document's first row.
                Dim sPrevious As String = "ISNULL((SELECT TOP 1 ClosingBalanceAmount FROM FMS_CreditorTransaction WHERE DocumentTypeID = " & .DocumentTypeID & " AND DocumentReferenceID = " & sDocRef &
                                          " AND RecordDate <= " & typConnection.dbcConnector.Date2SQL(.RecordDate) & " ORDER BY RecordDate DESC, ID DESC), 0)"
                sSQL = " INSERT INTO [FMS_CreditorTransaction] ([TransactionTypeID], [DocumentTypeID], [DocumentReferenceID], [CreditorID], [OriginalDate], [RecordDate], [TransactionDate]"
                sSQL &= ", [TransactionAmount], [DueDate], [GLPeriodID], [OriginalAmount], [OpeningBalanceAmount], [ClosingBalanceAmount], [PaymentTypeID], [PaymentReferenceID]"
                sSQL &= ", [GLPeriodID_FullyPaid_Allocated], [AutoAllocation], [IsReversed], [CurrencyID]) "
                sSQL &= " SELECT " & .TransactionTypeID & ", " & .DocumentTypeID & ", " & sDocRef & ", " & .CreditorID
                ' RecordDate keeps only the date part, while TransactionDate takes the server's
                ' current time.
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.OriginalDate) & ", " & typConnection.dbcConnector.Date2SQL(.RecordDate.Date) & ", GETDATE()"
                ' The invariant culture keeps a dot as the decimal separator whatever the locale,
                ' so 1234.5 never reaches the SQL as 1234,5.
                sSQL &= ", " & .TransactionAmount.ToString(ciInv) & ", " & typConnection.dbcConnector.Date2SQL(.DueDate) & ", " & .GLPeriodID & ", " & .OriginalAmount.ToString(ciInv)
                ' Opening is the previous closing balance and closing adds the amount: a previous
                ' closing of 110 and an amount of -30 give 110 and 80.
                sSQL &= ", " & sPrevious & ", " & sPrevious & " + " & .TransactionAmount.ToString(ciInv)
                sSQL &= ", " & .PaymentTypeID & ", " & If(sSQL_PaymentRefID = "", CStr(.PaymentReferenceID), sSQL_PaymentRefID)
                sSQL &= ", " & .GLPeriodID_FullyPaid_Allocated & ", " & CInt(.AutoAllocation) & ", " & CInt(.IsReversed) & ", " & .CurrencyID & vbCrLf
            End With
        Catch ex As Exception
            ' On failure the caller still gets a runnable statement, which logs the error through
            ' LogCriticalError instead of inserting.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Moves the balances of the document's rows recorded after typTxn's day by its amount, as
    ''' they come after it ("-1" on error).
    ''' </summary>
    Public Shared Function GetSQL_UpdateForwardTransactions(ByVal typTxn As cls_CreditorTransaction, ByVal typConnection As IConnectionVars) As String
        Try
            With typTxn
                Dim sAmount As String = .TransactionAmount.ToString(Globalization.CultureInfo.InvariantCulture)
                ' Rows on later days take the same shift in opening and closing. For example, a
                ' later row at 80 and 50 becomes 50 and 20 after a -30 insert. Rows on the same
                ' day are not moved.
                Return " UPDATE [FMS_CreditorTransaction] SET [OpeningBalanceAmount] = [OpeningBalanceAmount] + " & sAmount & ", [ClosingBalanceAmount] = [ClosingBalanceAmount] + " & sAmount &
                       " WHERE [DocumentTypeID] = " & .DocumentTypeID & " AND [DocumentReferenceID] = " & .DocumentReferenceID &
                       " AND [RecordDate] > " & typConnection.dbcConnector.Date2SQL(.RecordDate.Date) & vbCrLf
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only when building the statement throws.
        Return "-1"
    End Function

    ''' <summary>
    ''' Sets GLPeriodID_FullyPaid_Allocated on every row of a document: the latest GL period when its
    ''' amounts net to zero, else -1 (0 on its latest row). bDeclareVariables declares @TotalAmount
    ''' (pass False when the batch already has).
    ''' </summary>
    Public Shared Function GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid(ByVal lDocumentTypeID As Long, ByVal lDocumentReferenceID As Long, ByVal bDeclareVariables As Boolean, ByVal typConnection As IConnectionVars) As String
        Dim sFilter As String = " WHERE DocumentTypeID = " & lDocumentTypeID & " AND DocumentReferenceID = " & lDocumentReferenceID
        Dim sSQL As String = ""
        ' T-SQL rejects declaring @TotalAmount twice in one batch, so only the first such call in
        ' a batch should pass True.
        If bDeclareVariables Then sSQL &= "DECLARE @TotalAmount as Decimal(18,6)" & vbCrLf
        ' SUM over a document with no rows is NULL, which fails the = 0 test, and the ELSE branch
        ' then matches no rows.
        sSQL &= "SET @TotalAmount = (SELECT SUM(TransactionAmount) FROM FMS_CreditorTransaction" & sFilter & ")" & vbCrLf
        sSQL &= "IF @TotalAmount = 0" & vbCrLf
        sSQL &= "BEGIN" & vbCrLf
        ' Settled: every row of the document gets the highest GL period found among its rows.
        sSQL &= "	UPDATE FMS_CreditorTransaction SET GLPeriodID_FullyPaid_Allocated = (SELECT MAX(GLPeriodID) FROM FMS_CreditorTransaction" & sFilter & ")" & sFilter & vbCrLf
        sSQL &= "END" & vbCrLf
        sSQL &= "ELSE" & vbCrLf
        sSQL &= "BEGIN" & vbCrLf
        ' Unsettled: all rows are set to -1 first, so that afterwards only the latest row, by
        ' RecordDate and ID, holds 0.
        sSQL &= "	UPDATE FMS_CreditorTransaction SET GLPeriodID_FullyPaid_Allocated = -1" & sFilter & vbCrLf
        sSQL &= "	UPDATE FMS_CreditorTransaction SET GLPeriodID_FullyPaid_Allocated = 0 WHERE ID = (SELECT TOP 1 ID FROM FMS_CreditorTransaction" & sFilter & " ORDER BY RecordDate DESC, ID DESC)" & vbCrLf
        sSQL &= "END" & vbCrLf
        Return sSQL
    End Function

End Class
