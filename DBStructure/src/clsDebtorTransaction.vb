' Reads, writes and reports on rows of FMS_DebtorTransaction, where each row carries an opening
' and a closing running balance for one document, identified by DocumentTypeID plus
' DocumentReferenceID. The GetSQL_ functions only build T-SQL text for callers to run, often
' joined into one batch. When they fail, they return an EXEC LogCriticalError statement instead.
' The other functions run SQL through typConnection.dbcConnector and turn the results into
' cls_DebtorTransaction and other objects, mostly via Populate_DebtorTransaction. An insert
' derives its balances in SQL from the latest earlier row of the same document;
' GetSQL_UpdateForwardTransactions re-chains later rows, and
' GetSQL_UpdateDebtorTxn_GLPeriodID_FullyPaid sets the settlement period that
' UpdateStatementedFlag reads. Errors are caught and passed to
' typConnection.chlHandler.Err_Handler rather than rethrown.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Interfaces.Objects
Imports LANTAVIA.Enums
Imports System.Text
Imports LANTAVIA
Imports LANTAVIA.Parameters
Imports LANTAVIA.Functions
Imports System.Reflection
Imports System.Windows
Imports System.Globalization

''' <summary>
''' Every member is Shared and the class declares no fields, so it keeps no state between calls; all
''' database access goes through the IConnectionVars passed in.
''' </summary>
Public Class clsDebtorTransaction

#Region "CRUD Methods"

    ''' <summary>
    ''' Copies one row of the first table of dtsDataset into a new cls_DebtorTransaction, reading
    ''' columns by name; lRow picks the row, so callers can walk a multi-row result, as
    ''' GetSQL_UpdateForwardTransactions does.
    ''' </summary>
    Public Shared Function Populate_DebtorTransaction(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_DebtorTransaction

        Dim typDebtorTransaction = New cls_DebtorTransaction

        Try

            ' DatasetIsEmpty answers in three states: True for no rows, False for rows present,
            ' and Err when the check itself failed.
            Dim xStatus = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If xStatus <> TrueFalseErrorType.Err Then
                ' With no rows the freshly constructed object is returned unfilled.
                If xStatus = TrueFalseErrorType.True Then
                Else
                    ' An lRow at or beyond the row count raises an exception here, which the Catch
                    ' below logs.
                    Dim drwDataRow As DataRow = dtsDataset.Tables(0).Rows(lRow)
                    With drwDataRow

                        typDebtorTransaction.ID = .Item("ID")
                        typDebtorTransaction.TransactionTypeID = .Item("TransactionTypeID")
                        typDebtorTransaction.DocumentTypeID = .Item("DocumentTypeID")
                        typDebtorTransaction.DocumentReferenceID = .Item("DocumentReferenceID")
                        typDebtorTransaction.DebtorID = .Item("DebtorID")
                        ' Only the four date columns are checked for DBNull; when one is null its
                        ' property keeps whatever value the new object started with.
                        If Not IsDBNull(.Item("OriginalDate")) Then
                            typDebtorTransaction.OriginalDate = CDate(.Item("OriginalDate"))
                        End If
                        If Not IsDBNull(.Item("RecordDate")) Then
                            typDebtorTransaction.RecordDate = CDate(.Item("RecordDate"))
                        End If
                        If Not IsDBNull(.Item("TransactionDate")) Then
                            typDebtorTransaction.TransactionDate = CDate(.Item("TransactionDate"))
                        End If
                        typDebtorTransaction.TransactionAmount = .Item("TransactionAmount")
                        If Not IsDBNull(.Item("DueDate")) Then
                            typDebtorTransaction.DueDate = CDate(.Item("DueDate"))
                        End If
                        typDebtorTransaction.GLPeriodID = .Item("GLPeriodID")
                        typDebtorTransaction.OriginalAmount = .Item("OriginalAmount")
                        typDebtorTransaction.OpeningBalanceAmount = .Item("OpeningBalanceAmount")
                        typDebtorTransaction.ClosingBalanceAmount = .Item("ClosingBalanceAmount")
                        typDebtorTransaction.PaymentTypeID = .Item("PaymentTypeID")
                        typDebtorTransaction.PaymentReferenceID = .Item("PaymentReferenceID")
                        typDebtorTransaction.GLPeriodID_FullyPaid_Allocated = .Item("GLPeriodID_FullyPaid_Allocated")
                        ' ToString turns a DBNull note into an empty string instead of failing.
                        typDebtorTransaction.Notes = .Item("Notes").ToString
                        typDebtorTransaction.AutoAllocation = .Item("AutoAllocation")
                        typDebtorTransaction.HideOnStatement = .Item("HideOnStatement")
                        typDebtorTransaction.ShownOnStatement = .Item("ShownOnStatement")
                        typDebtorTransaction.IsReversed = .Item("IsReversed")
                        typDebtorTransaction.CurrencyID = .Item("CurrencyID")

                    End With
                End If


            Else
                ' The Err state means the dataset could not be examined, so the connector's stored
                ' exception is what gets reported.
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' The object comes back on success, on an empty result and on error alike, so callers
        ' cannot tell those cases apart from the return value.
        Return typDebtorTransaction

    End Function


    ''' <summary>
    ''' Runs the statement from GetSQL_Insert_DebtorTransaction, with no override expressions, and
    ''' returns True only when ExecSQL reports success. It does not touch later rows of the same
    ''' document; their balances are re-chained by the statements from
    ''' GetSQL_UpdateForwardTransactions.
    ''' </summary>
    Public Shared Function InsertDebtorTransaction(ByVal typDebtorTransaction As cls_DebtorTransaction, ByVal typConnection As IConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_DebtorTransaction(typDebtorTransaction, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bReturn = True
            Else
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function


    ''' <summary>
    ''' Builds an INSERT whose balance columns are worked out by the database from rows already
    ''' stored. sSQL_PaymentRefID and sSQL_DocRefID, when not empty, are pasted in as raw SQL text
    ''' in place of the object's PaymentReferenceID and DocumentReferenceID, so a caller building a
    ''' larger batch can pass an expression that is only resolved when the batch runs.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DebtorTransaction(ByVal typDebtorTransaction As cls_DebtorTransaction, ByVal typConnection As IConnectionVars, Optional ByVal sSQL_PaymentRefID As String = "", Optional ByVal sSQL_DocRefID As String = "") As String

        Dim sSQL As String = ""

        Try

            With typDebtorTransaction

                sSQL = " INSERT INTO [FMS_DebtorTransaction] "
                sSQL += " ( "
                sSQL += "  [TransactionTypeID] "
                sSQL += ", [DocumentTypeID] "
                sSQL += ", [DocumentReferenceID] "
                sSQL += ", [DebtorID] "
                sSQL += ", [OriginalDate] "
                sSQL += ", [RecordDate] "
                sSQL += ", [TransactionDate] "
                sSQL += ", [TransactionAmount] "
                sSQL += ", [DueDate] "
                sSQL += ", [GLPeriodID] "
                sSQL += ", [OriginalAmount] "
                sSQL += ", [OpeningBalanceAmount] "
                sSQL += ", [ClosingBalanceAmount] "
                sSQL += ", [PaymentTypeID] "
                sSQL += ", [PaymentReferenceID] "
                sSQL += ", [GLPeriodID_FullyPaid_Allocated] "
                sSQL += ", [Notes] "
                sSQL += ", [AutoAllocation] "
                sSQL += ", [HideOnStatement] "
                sSQL += ", [ShownOnStatement] "
                sSQL += ", [IsReversed] "
                sSQL += ", [CurrencyID] "
                sSQL += " ) "
                ' INSERT ... SELECT is used instead of VALUES so that the opening and closing
                ' balances can come from subqueries evaluated in the same statement.
                sSQL += " SELECT "
                sSQL += "  " & .TransactionTypeID & " AS TransactionTypeID "
                sSQL += ", " & .DocumentTypeID & " AS DocumentTypeID "
                ' The same override is used again in both balance subqueries below, so the row and
                ' its balance lookup always refer to the same document.
                If sSQL_DocRefID = "" Then
                    sSQL += ", " & .DocumentReferenceID & " AS DocumentReferenceID "
                Else
                    sSQL += ", " & sSQL_DocRefID & " AS DocumentReferenceID "
                End If
                sSQL += ", " & .DebtorID & " AS DebtorID "
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.OriginalDate) & " AS OriginalDate "
                ' RecordDate is stored with its time removed, while the balance lookups below
                ' compare against the full RecordDate including any time.
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.RecordDate.Date) & " AS RecordDate "
                ' The object's TransactionDate is ignored; the server clock stamps the row, and
                ' that stamp is the second sort key when picking the previous balance.
                sSQL += ", getdate() AS TransactionDate "
                ' Formatting with the invariant culture always gives a period as the decimal
                ' separator, whatever the workstation locale, so the number stays valid in SQL.
                sSQL += ", " & Convert.ToString(.TransactionAmount, CultureInfo.InvariantCulture) & " AS TransactionAmount"
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.DueDate) & " AS DueDate"
                sSQL += ", " & .GLPeriodID & " AS GLPeriodID"
                sSQL += ", " & Convert.ToString(.OriginalAmount, CultureInfo.InvariantCulture) & " AS OriginalAmount"
                ' The opening balance is the ClosingBalanceAmount of the newest row of the same
                ' document recorded on or before this RecordDate, ordered by RecordDate then
                ' TransactionDate; ISNULL makes the first row of a document open at 0.
                sSQL += ", ISNULL((SELECT TOP 1 ClosingBalanceAmount FROM FMS_DebtorTransaction WHERE DocumentTypeID = " & .DocumentTypeID & " AND DocumentReferenceID = " & If(sSQL_DocRefID = "", CStr(.DocumentReferenceID), sSQL_DocRefID)
                sSQL += "    AND RecordDate <= " & typConnection.dbcConnector.Date2SQL(.RecordDate) & " ORDER BY recorddate desc, TransactionDate desc), 0) AS OpeningBalanceAmount "
                sSQL += ", ISNULL((SELECT TOP 1 ClosingBalanceAmount FROM FMS_DebtorTransaction WHERE DocumentTypeID = " & .DocumentTypeID & " AND DocumentReferenceID = " & If(sSQL_DocRefID = "", CStr(.DocumentReferenceID), sSQL_DocRefID)
                ' The closing balance repeats the same lookup and adds TransactionAmount. For
                ' example, a previous closing of 500 and an amount of -200 give opening 500 and
                ' closing 300.
                sSQL += "    AND RecordDate <= " & typConnection.dbcConnector.Date2SQL(.RecordDate) & " ORDER BY  recorddate desc, TransactionDate desc), 0) + " & Convert.ToString(.TransactionAmount, CultureInfo.InvariantCulture) & " AS ClosingBalanceAmount "
                sSQL += ", " & .PaymentTypeID & " AS PaymentTypeID"
                If sSQL_PaymentRefID = "" Then
                    sSQL += ", " & .PaymentReferenceID & " AS DebtorID"
                Else
                    sSQL += ", " & sSQL_PaymentRefID & " AS DebtorID"
                End If
                sSQL += ", " & .GLPeriodID_FullyPaid_Allocated & " AS GLPeriodID_FullyPaid_Allocated"
                ' Str2SQL turns the notes into an SQL string literal, quotes included.
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes) & " AS Notes"
                sSQL += ", " & .AutoAllocation & " AS AutoAllocation"
                sSQL += ", " & .HideOnStatement & " AS HideOnStatement"
                sSQL += ", " & .ShownOnStatement & " AS ShownOnStatement"
                sSQL += ", " & .IsReversed & " AS IsReversed"
                sSQL += ", " & .CurrencyID & " AS CurrencyID" & vbCrLf

            End With

        Catch ex As Exception
            ' On failure a runnable EXEC LogCriticalError statement is returned instead of SQL
            ' with parts missing, so a batch that joins this text still runs and records which
            ' builder failed.
            sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Builds an UPDATE keyed on ID that overwrites every column from the object, including both
    ''' stored balances and TransactionDate. Every property must therefore already hold the value
    ''' wanted in the table, usually from Populate_DebtorTransaction followed by changes.
    ''' </summary>
    Public Shared Function GetSQL_Update_DebtorTransaction(ByVal typDebtorTransaction As cls_DebtorTransaction, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typDebtorTransaction
                sSQL = " UPDATE [FMS_DebtorTransaction] "
                sSQL += " SET "
                sSQL += "  [TransactionTypeID] = " & .TransactionTypeID
                sSQL += ", [DocumentTypeID] = " & .DocumentTypeID
                sSQL += ", [DocumentReferenceID] = " & .DocumentReferenceID
                sSQL += ", [DebtorID] = " & .DebtorID
                sSQL += ", [OriginalDate] = " & typConnection.dbcConnector.Date2SQL(.OriginalDate)
                ' Unlike the insert, RecordDate is written with any time part it carries.
                sSQL += ", [RecordDate] = " & typConnection.dbcConnector.Date2SQL(.RecordDate)
                sSQL += ", [TransactionDate] = " & typConnection.dbcConnector.Date2SQL(.TransactionDate)
                sSQL += ", [TransactionAmount] = " & Convert.ToString(.TransactionAmount, CultureInfo.InvariantCulture)
                sSQL += ", [DueDate] = " & typConnection.dbcConnector.Date2SQL(.DueDate)
                sSQL += ", [GLPeriodID] = " & .GLPeriodID
                sSQL += ", [OriginalAmount] = " & Convert.ToString(.OriginalAmount, CultureInfo.InvariantCulture)
                sSQL += ", [OpeningBalanceAmount] = " & Convert.ToString(.OpeningBalanceAmount, CultureInfo.InvariantCulture)
                sSQL += ", [ClosingBalanceAmount] = " & Convert.ToString(.ClosingBalanceAmount, CultureInfo.InvariantCulture)
                sSQL += ", [PaymentTypeID] = " & .PaymentTypeID
                sSQL += ", [PaymentReferenceID] = " & .PaymentReferenceID
                sSQL += ", [GLPeriodID_FullyPaid_Allocated] = " & .GLPeriodID_FullyPaid_Allocated
                sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", [AutoAllocation] = " & .AutoAllocation
                sSQL += ", [HideOnStatement] = " & .HideOnStatement
                sSQL += ", [ShownOnStatement] = " & .ShownOnStatement
                sSQL += ", [IsReversed] = " & .IsReversed
                sSQL += ", [CurrencyID] = " & .CurrencyID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Builds a T-SQL block that sets GLPeriodID_FullyPaid_Allocated for every row of one document,
    ''' depending on whether its transaction amounts net to zero.
    ''' </summary>
    Public Shared Function GetSQL_UpdateDebtorTxn_GLPeriodID_FullyPaid(ByVal lDocumentTypeID As Long, ByVal lDocumentReferenceID As Long, ByVal bDeclareVariables As Boolean, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            Dim sFilter As String = ""

            sFilter = " WHERE DocumentTypeID = " & lDocumentTypeID
            sFilter += " AND DocumentReferenceID = " & lDocumentReferenceID

            ' Pass bDeclareVariables as True only for the first block in a batch, because T-SQL
            ' rejects declaring @TotalAmount twice in one batch; later blocks reuse the variable.
            If bDeclareVariables Then
                sSQL += "DECLARE @TotalAmount as Decimal(18,6)"
            End If

            ' SUM yields NULL when the document has no rows, so the equality test below is not
            ' true and the ELSE branch runs, which then matches no rows.
            sSQL += "SET @TotalAmount = (SELECT SUM(TransactionAmount) FROM FMS_DebtorTransaction"
            sSQL += sFilter & ")"
            ' A zero total means the document's charges and settlements cancel out, so the
            ' document counts as fully paid.
            sSQL += "IF @TotalAmount = 0" & vbCrLf
            sSQL += "BEGIN" & vbCrLf
            ' Every row of the document gets the highest GLPeriodID among those rows, the period
            ' in which it became settled.
            sSQL += "	UPDATE FMS_DebtorTransaction SET GLPeriodID_FullyPaid_Allocated = ("
            sSQL += "SELECT MAX(GLPeriodID) FROM FMS_DebtorTransaction "
            sSQL += sFilter & ")" & vbCrLf

            ' The filter is appended again so that the UPDATE itself only touches this document's
            ' rows; without it every transaction in the table would be changed.
            sSQL += sFilter & vbCrLf

            sSQL += "END" & vbCrLf
            sSQL += "ELSE" & vbCrLf
            sSQL += "BEGIN" & vbCrLf

            ' When the document is still open, all its rows are first marked -1...
            sSQL += "	UPDATE FMS_DebtorTransaction SET GLPeriodID_FullyPaid_Allocated = -1" & sFilter

            ' ...and then only its latest row, by RecordDate then ID, is set to 0.
            ' UpdateStatementedFlag treats both 0 and -1 as not yet fully paid because it tests
            ' for values below 1.
            sSQL += "	UPDATE FMS_DebtorTransaction SET GLPeriodID_FullyPaid_Allocated = 0" & " WHERE ID ="
            sSQL += " (SELECT TOP 1 ID FROM FMS_DebtorTransaction " & sFilter
            sSQL += " ORDER BY RecordDate DESC, ID DESC)"

            sSQL += "END"
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Returns UPDATE statements that re-chain the balances of the same document's rows recorded
    ''' after typTransaction, starting from typTransaction.ClosingBalanceAmount, which must
    ''' therefore already hold the stored closing balance. Returns an empty string when there are no
    ''' such rows and "-1" on failure, so callers must check for "-1" before running the text.
    ''' </summary>
    Public Shared Function GetSQL_UpdateForwardTransactions(ByVal typTransaction As cls_DebtorTransaction, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            Dim sSQL_Select As String = ""
            Dim sFilter As String = ""

            ' Comparing with the start of typTransaction's RecordDate day takes in every row whose
            ' RecordDate falls after that midnight.
            sFilter = " WHERE RecordDate > " & typConnection.dbcConnector.Date2SQL(typTransaction.RecordDate.Date)
            sFilter += " AND DocumentTypeID = " & typTransaction.DocumentTypeID
            sFilter += " AND DocumentReferenceID = " & typTransaction.DocumentReferenceID
            ' The ORDER BY goes into the condition because GetSQL_DebtorTransaction appends the
            ' condition text at the very end of its SELECT.
            sFilter += " ORDER BY RecordDate, ID "

            sSQL_Select = clsDebtorTransaction.GetSQL_DebtorTransaction(typConnection, sFilter)

            Dim dtsDebtorTxn As DataSet = typConnection.dbcConnector.GetDataSet(sSQL_Select)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDebtorTxn)
                Case TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return "-1"
                ' No later rows means nothing to re-chain, and the empty string is returned.
                Case TrueFalseErrorType.True
                Case Else

                    Dim bStop As Boolean = False
                    Dim dclClosingBalance As Decimal

                    For I = 0 To dtsDebtorTxn.Tables(0).Rows.Count - 1
                        Dim ctlDebtorTransaction As cls_DebtorTransaction = clsDebtorTransaction.Populate_DebtorTransaction(dtsDebtorTxn, typConnection, I)
                        ' A row can sort earlier than typTransaction yet still pass the filter
                        ' when typTransaction.RecordDate has a time part. Such a row comes before
                        ' typTransaction in the chain, so typTransaction's own opening and closing
                        ' are moved to follow it instead of emitting SQL. Since typTransaction is
                        ' changed here, callers see its new balances.
                        If ctlDebtorTransaction.RecordDate < typTransaction.RecordDate Then
                            With typTransaction
                                .OpeningBalanceAmount = ctlDebtorTransaction.ClosingBalanceAmount
                                .ClosingBalanceAmount = .OpeningBalanceAmount + .TransactionAmount
                            End With
                        Else

                            ' The running balance is seeded once, at the first row on or after
                            ' typTransaction, from typTransaction's closing balance at that
                            ' moment.
                            If bStop = False Then
                                dclClosingBalance = typTransaction.ClosingBalanceAmount
                            End If
                            bStop = True
                            With ctlDebtorTransaction
                                ' Each later row opens at the running balance and closes at that
                                ' balance plus its own amount. For example, a seed of 300 with
                                ' rows of 50 and -100 gives 300→350 and then 350→250.
                                .OpeningBalanceAmount = dclClosingBalance
                                .ClosingBalanceAmount = .OpeningBalanceAmount + .TransactionAmount
                                ' The UPDATE texts are joined with no separator; each starts with
                                ' a space and a new UPDATE keyword, so the result runs as one
                                ' batch of separate statements.
                                sSQL += clsDebtorTransaction.GetSQL_Update_DebtorTransaction(ctlDebtorTransaction, typConnection)
                                dclClosingBalance += .TransactionAmount
                            End With
                        End If
                    Next

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = "-1"
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Builds a DELETE of one row by ID. The balances stored on the document's other rows are left
    ''' as they were.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DebtorTransaction(ByVal typDebtorTransaction As cls_DebtorTransaction, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [FMS_DebtorTransaction] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typDebtorTransaction.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


#End Region

#Region "Get Data"

    ''' <summary>
    ''' Builds the full column list that Populate_DebtorTransaction reads by name. sCondition is
    ''' appended verbatim, so it must start with a space and hold a WHERE and/or ORDER BY clause.
    ''' </summary>
    Public Shared Function GetSQL_DebtorTransaction(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [TransactionTypeID] "
            sSQL += ", [DocumentTypeID] "
            sSQL += ", [DocumentReferenceID] "
            sSQL += ", [DebtorID] "
            sSQL += ", [OriginalDate] "
            sSQL += ", [RecordDate] "
            sSQL += ", [TransactionDate] "
            sSQL += ", [TransactionAmount] "
            sSQL += ", [DueDate] "
            sSQL += ", [GLPeriodID] "
            sSQL += ", [OriginalAmount] "
            sSQL += ", [OpeningBalanceAmount] "
            sSQL += ", [ClosingBalanceAmount] "
            sSQL += ", [PaymentTypeID] "
            sSQL += ", [PaymentReferenceID] "
            sSQL += ", [GLPeriodID_FullyPaid_Allocated] "
            sSQL += ", [Notes] "
            sSQL += ", [AutoAllocation] "
            sSQL += ", [HideOnStatement] "
            sSQL += ", [ShownOnStatement] "
            sSQL += ", [IsReversed] "
            sSQL += ", [CurrencyID] "
            sSQL += " FROM [FMS_DebtorTransaction] "
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


	''' <summary>
	''' Looks up one transaction by its ID through the search-clause overload; if no row matches, an
	''' unfilled object comes back.
	''' </summary>
	Public Shared Function GetDebtorTransaction(ByVal lDebtorTransactionID As Long, ByVal typConnection As IConnectionVars) As cls_DebtorTransaction

		Dim typDebtorTransaction As New cls_DebtorTransaction

		Try

			typDebtorTransaction = GetDebtorTransaction(" WHERE [ID] = " & lDebtorTransactionID, typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typDebtorTransaction

	End Function

    ''' <summary>
    ''' Returns the newest row of a document recorded on or before the given day. Its
    ''' ClosingBalanceAmount is the document's balance as at the end of that day.
    ''' </summary>
    Public Shared Function GetDebtorTransaction(ByVal lDocTypeID As Long, ByVal lDocRefID As Long, ByVal dteDate As Date, ByVal typConnection As IConnectionVars) As cls_DebtorTransaction

        Dim typDebtorTransaction As New cls_DebtorTransaction

        Try
            Dim sSQL As String = ""

            ' Moving the time to 23:59:59 makes rows recorded at any time on dteDate count, not
            ' just those stamped at midnight.
            dteDate = New Date(dteDate.Year, dteDate.Month, dteDate.Day, 23, 59, 59)

            sSQL = "SELECT TOP 1 * FROM [FMS_DebtorTransaction] "
            sSQL += " WHERE " & vbNewLine
            sSQL += "[DocumentTypeID] = " & lDocTypeID & " AND [DocumentReferenceID] = " & lDocRefID
			sSQL += " AND " & vbNewLine
            sSQL += " FMS_DebtorTransaction.[RecordDate] <= " & typConnection.dbcConnector.Date2SQL(dteDate) & vbNewLine
            ' ID DESC breaks ties between rows with the same RecordDate, so the one inserted last
            ' wins.
            sSQL += " ORDER BY [RecordDate] DESC,[ID] DESC"

            typDebtorTransaction = Populate_DebtorTransaction(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typDebtorTransaction
	End Function

	''' <summary>
	''' Runs the shared SELECT with the caller's clause and fills the object from the first row
	''' only; any further matches are ignored.
	''' </summary>
	Public Shared Function GetDebtorTransaction(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_DebtorTransaction

		Dim typDebtorTransaction As New cls_DebtorTransaction

		Try

			Dim sSQL As String = ""

			sSQL = GetSQL_DebtorTransaction(typConnection, sSearchClause)
			typDebtorTransaction = Populate_DebtorTransaction(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typDebtorTransaction

	End Function

#End Region

#Region "Grid Methods"

	''' <summary>
	''' Fills a LISTBOX with the RecordTypes
	''' </summary>
	''' <param name="lstCheckListbox">LISTBOX to fill with RecordTypes</param>
	Public Shared Function FillRecordTypesToCheckListbox(ByRef lstCheckListbox As System.Windows.Forms.ListBox, ByVal typConnection As IConnectionVars) As Boolean

		' Returns True only once the ListBox has been bound. Failures, including a missing
		' parameter view, are logged and return False.
		Dim bReturn As Boolean = False

		Try

			Dim dtvRecordTypes As DataView


			bReturn = False
			'Get data from Parameters table
            dtvRecordTypes = typConnection.prmParameters.GetParamDataView("DEBTOR_TXN_RECORD_TYPE", True, False)
			' Sorting on NumField1 shows the record types in their numeric code order instead of
			' table order.
			dtvRecordTypes.Sort = "NumField1"
			'Fill lstChecklistbox with record types
			With lstCheckListbox
				.DataSource = dtvRecordTypes
				.DisplayMember = "Description"
				' The bound value of each item is the type's NumField1 code, the same code that
				' eDebtorTransactionRecordType values are compared with in
				' GetDebtorDocumentBalance.
				.ValueMember = "NumField1"
			End With

			bReturn = True

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bReturn

	End Function

#End Region

    ''' <summary>
    ''' Runs the stored ageing query for one debtor, optionally with its child debtors, and folds
    ''' all result rows into a single total row.
    ''' </summary>
    Public Shared Function GetAgeings(ByVal lDebtorID As Long, ByVal sPeriod As String, ByVal bIncludeChildDebtors As Boolean, ByVal typConnection As IConnectionVars) As DataSet
        'Return the debtors Account txn and ageing.
        'Uses the stored SQL statement to return all data

        Dim dtsRecords As New DataSet

        Try
            ' Invalid input returns Nothing. A missing or unreadable template returns an empty
            ' DataSet instead, so callers must handle both results.
            If lDebtorID = 0 Or sPeriod.Trim = "" Or Not sPeriod.Trim.All(AddressOf Char.IsDigit) Then
                Return Nothing
            End If

            Dim sSQL As String = ""

			' The query text is not built here; it is read from the SQL_Statements table and
			' completed by replacing its % placeholders.
			sSQL = "SELECT SQL_Statement FROM SQL_Statements WHERE Name = 'frmDebtorATBListing'"
			Dim dsRecords = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dsRecords)
				Case TrueFalseErrorType.Err
					typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return dtsRecords
				Case TrueFalseErrorType.True
					' No matching template row is reported as an error, not treated as an empty
					' result.
					typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, "SQL Statement for Debtor ATB not found.", MsgBoxStyle.Critical)
					Return dtsRecords
				Case Else
					sSQL = dsRecords.Tables(0).Rows(0)("SQL_Statement").ToString
			End Select


			Dim sbdATB As New System.Text.StringBuilder(sSQL)

            ' Each ageing bucket gets the period shifted back by that bucket's offset, as computed
            ' by GetAdjustedPeriod.
            sbdATB.Replace("%Current%", sPeriod)
            sbdATB.Replace("%30Days%", GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.eThirtyDays, typConnection))
            sbdATB.Replace("%60Days%", GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.eSixtyDays, typConnection))
            sbdATB.Replace("%90Days%", GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.eNinetyDays, typConnection))
            sbdATB.Replace("%120Days%", GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.eHundredTwentyDays, typConnection))

			' The year is the first four characters of the period, so "202405" becomes "202305"
			' for %LastYear%.
			Dim iYear As Integer = Val(sPeriod.Substring(0, 4))
            sbdATB.Replace("%LastYear%", sPeriod.Replace(iYear, iYear - 1))

            sbdATB.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)
            ' Exchange rates in the template are taken as at the current date on every run.
            sbdATB.Replace("%ExchangeRateDate%", typConnection.dbcConnector.Date2SQL(Today))
            sbdATB.Append(vbNewLine)
            ' The debtor filter is appended after the template, so the stored template must end
            ' where a WHERE clause can follow.
            sbdATB.Append(" WHERE [DbtrAgedBalance].[DebtorID] = " & lDebtorID)
            ' With child debtors included, rows whose ParentID is this debtor are also matched.
            If bIncludeChildDebtors Then sbdATB.Append(" OR ParentID = " & lDebtorID)

            sSQL = sbdATB.ToString

            dtsRecords = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRecords)
                Case TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim dtblMovements As DataTable = dtsRecords.Tables(0)
                    ' All rows after the first are folded into row 0. Columns of type Decimal,
                    ' Double or Single are summed; column 0 and non-numeric columns keep row 0's
                    ' values.
                    For RecNo As Integer = 1 To dtblMovements.Rows.Count - 1
                        For ColNo As Integer = 1 To dtblMovements.Columns.Count - 1
                            Select Case dtblMovements.Columns(ColNo).DataType.Name
                                Case "Decimal", "Double", "Single"
                                    ' For example, a numeric column holding 100, 50 and 25 ends as
                                    ' 175 in row 0.
                                    dtblMovements.Rows(0).Item(ColNo) += dtblMovements.Rows(RecNo).Item(ColNo)
                            End Select
                        Next
                        ' Delete on a row in Unchanged state only marks it, so Rows.Count and the
                        ' indexes used by the loop stay valid until AcceptChanges removes the
                        ' marked rows.
                        dtblMovements.Rows(RecNo).Delete()
                    Next
                    dtblMovements.AcceptChanges()
                    dtblMovements = Nothing
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsRecords

    End Function

    ''' <summary>
    ''' Runs the detailed ageing template with the same period placeholders but adds no debtor
    ''' filter, does not fold the rows, and does not fill %ExchangeRateDate%, so every row the
    ''' template yields is returned.
    ''' </summary>
    Public Shared Function GetAgeingsFull(ByVal sPeriod As String, ByVal bIncludeChildDebtors As Boolean, ByVal typConnection As IConnectionVars) As DataSet
        'Return the debtors Account txn and ageing.
        'Uses the stored SQL statement to return all data

        Dim dtsRecords As New DataSet

        Try

            If sPeriod.Trim = "" Or Not sPeriod.Trim.All(AddressOf Char.IsDigit) Then
                Return Nothing
            End If

            Dim sSQL As String = ""
			sSQL = "SELECT SQL_Statement FROM SQL_Statements WHERE Name = 'frmDebtorATBListingDetailed'"
			Dim dsRecords = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dsRecords)
				Case TrueFalseErrorType.Err
					typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return dtsRecords
				Case TrueFalseErrorType.True
					typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, "SQL Statement for Debtor ATB not found.", MsgBoxStyle.Critical)
					Return dtsRecords
				Case Else
					sSQL = dsRecords.Tables(0).Rows(0)("SQL_Statement").ToString
			End Select

			Dim sbdATB As New System.Text.StringBuilder(sSQL)

			sbdATB.Replace("%Current%", sPeriod)
			sbdATB.Replace("%30Days%", GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.eThirtyDays, typConnection))
			sbdATB.Replace("%60Days%", GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.eSixtyDays, typConnection))
			sbdATB.Replace("%90Days%", GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.eNinetyDays, typConnection))
			sbdATB.Replace("%120Days%", GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.eHundredTwentyDays, typConnection))

			Dim iYear As Integer = Val(sPeriod.Substring(0, 4))
			sbdATB.Replace("%LastYear%", sPeriod.Replace(iYear, iYear - 1))


			sbdATB.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)
			sbdATB.Append(vbNewLine)
			sSQL = sbdATB.ToString

			' The detailed rows are returned as the template produces them, and no empty-result
			' check is made.
			dtsRecords = typConnection.dbcConnector.GetDataSet(sSQL)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return dtsRecords


	End Function

    ''' <summary>
    ''' Shifts a six-character YYYYPP period back by the number of periods given by the numeric
    ''' value of eAgeing, rolling into the previous year and assuming twelve periods per year.
    ''' </summary>
    Public Shared Function GetAdjustedPeriod(sPeriod As String, eAgeing As eDebtorAcctTxnAgeing, ByVal typConnection As IConnectionVars) As String
        'Description   : Rollover Year if the factored period is less than '01'

        Dim sReturn As String = ""

        Try
            Dim iYear, iPeriod As Integer
            Dim sTempPeriod As String = sPeriod.Trim
            Dim bYearAdjustmentReqd As Boolean = False

            ' A period of any other length returns an empty string, which then fills the matching
            ' placeholder with nothing.
            If sPeriod.Trim.Length = 6 Then
                Select Case eAgeing
                    ' The current and last-year buckets use the period unchanged; %LastYear% is
                    ' worked out by the callers.
                    Case eDebtorAcctTxnAgeing.eCurrent, eDebtorAcctTxnAgeing.eLastYear
                        sReturn = sPeriod
                    Case Else
                        iYear = Val(Mid(sTempPeriod, 1, 4))
                        iPeriod = Val(Mid(sTempPeriod, 5, 2))
                        ' The test is <=, so a period equal to the offset also rolls back. For
                        ' example, 202403 shifted by 3 gives 15-3 = 12 in year 2023, that is
                        ' "202312", and 202401 shifted by 2 gives "202311".
                        If iPeriod <= eAgeing Then
                            iPeriod += 12
                            bYearAdjustmentReqd = True
                        End If
                        iPeriod -= eAgeing
                        If bYearAdjustmentReqd Then iYear = iYear - 1
                        ' Zero-padding keeps the result in the same six-character YYYYPP form as
                        ' the input.
                        sReturn = Format(iYear, "0000") & Format(iPeriod, "00")
                End Select
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn

    End Function


    ''' <summary>
    ''' Reads the month-to-date movement totals for one GL period into a cls_DebtorMonthlyMovement;
    ''' on an empty result or an error the new object is returned unfilled.
    ''' </summary>
    Public Shared Function GetMTDMovements(ByVal lDebtorID As Long, ByVal sPeriod As String, ByVal bInclChildDebtors As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_DebtorMonthlyMovement

        Dim typDebtorMonthlyMovement As New cls_DebtorMonthlyMovement

        Try

			Dim dtsReturn As DataSet
			With typConnection.dbcConnector
				dtsReturn = .GetDataSet(clsDebtorTransaction.GetSQL_MTDMovements(lDebtorID, sPeriod, bInclChildDebtors, typConnection))
				Select Case .DatasetIsEmpty(dtsReturn)
					Case TrueFalseErrorType.Err
						typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)

					Case TrueFalseErrorType.True
					Case Else
						With dtsReturn.Tables(0).Rows(lRow)
							' Val on the text form turns a NULL sum, shown as an empty string,
							' into 0. The aggregate query always returns one row, so a debtor with
							' no movements gets zeros.
							typDebtorMonthlyMovement.MTDCredits = Val(.Item("MTDCredits").ToString)
							typDebtorMonthlyMovement.MTDInvoices = Val(.Item("MTDInvoices").ToString)
							typDebtorMonthlyMovement.MTDJournals = Val(.Item("MTDJournals").ToString)
							typDebtorMonthlyMovement.MTDReceipts = Val(.Item("MTDReceipts").ToString)
							typDebtorMonthlyMovement.MTDSettlementDiscounts = Val(.Item("MTDSettlementDiscounts").ToString)
							typDebtorMonthlyMovement.MTDAdjustments = Val(.Item("MTDAdjustments").ToString)
							typDebtorMonthlyMovement.MTDWithholdingTax = Val(.Item("MTDWithholdingTax").ToString)
						End With
				End Select
			End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDebtorMonthlyMovement

    End Function

    ''' <summary>
    ''' Builds a query that sums each movement type from FMS_DebtorMonthlyMovement for the debtor,
    ''' and optionally its children, in the GL period whose calendar code equals sPeriod.
    ''' </summary>
    Public Shared Function GetSQL_MTDMovements(ByVal lDebtorID As Long, ByVal sPeriod As String, ByVal bInclChildDebtors As Boolean, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DECLARE @DebtorID AS BIGINT "
            sSQL += vbNewLine + " DECLARE @Period AS VARCHAR(10) "
            sSQL += vbNewLine + " DECLARE @IncludeChildDebtors AS INT "
            ' The period is passed as a quoted string and compared with the calendar's GLPeriod
            ' code, not with a period ID.
            sSQL += vbNewLine + " SET @Period   " & vbTab & vbTab & vbTab & "= " & typConnection.dbcConnector.Str2SQL(sPeriod)
            sSQL += vbNewLine + " SET @DebtorID " & vbTab & vbTab & vbTab & "= " & lDebtorID

            If bInclChildDebtors Then
                sSQL += vbNewLine + " SET @IncludeChildDebtors = 1 "
            Else
                sSQL += vbNewLine + " SET @IncludeChildDebtors = 0 "
            End If

            sSQL += vbNewLine + " SELECT  "
            sSQL += vbNewLine + " " & vbTab & " SUM(MTDInvoices) AS [MTDInvoices] "
            sSQL += vbNewLine + " " & vbTab & ",SUM(MTDCredits) AS [MTDCredits]  "
            sSQL += vbNewLine + " " & vbTab & ",SUM(MTDSettlementDiscounts) AS [MTDSettlementDiscounts]  "
            sSQL += vbNewLine + " " & vbTab & ",SUM(MTDReceipts) AS [MTDReceipts]  "
            sSQL += vbNewLine + " " & vbTab & ",SUM(MTDJournals) AS [MTDJournals]  "
            sSQL += vbNewLine + " " & vbTab & ",SUM(MTDAdjustments) AS [MTDAdjustments]  "
            sSQL += vbNewLine + " " & vbTab & ",SUM(MTDWithholdingTax) AS [MTDWithholdingTax]  "
            sSQL += vbNewLine + " FROM  "
            sSQL += vbNewLine + " " & vbTab & "[FMS_DebtorMonthlyMovement] AS [DbtrMthMvt]  "
            sSQL += vbNewLine + " " & vbTab & "LEFT JOIN [FMS_GL_Calendar] AS [GLCalendar] ON [DbtrMthMvt].[GLPeriodID] = [GLCalendar].[ID]  "
            sSQL += vbNewLine + " " & vbTab & "LEFT JOIN [Debtor] AS [D] ON [DbtrMthMvt].[DebtorID] = [D].[ID]  "
            sSQL += vbNewLine + " WHERE  "
            ' When child debtors are excluded, the CASE compares ParentID with -1 instead of the
            ' debtor ID, so only rows matched on DebtorID remain.
            sSQL += vbNewLine + " " & vbTab & "([DebtorID] = @DebtorID OR D.ParentID = (CASE WHEN @IncludeChildDebtors = 1 THEN @DebtorID ELSE -1 END)) "
            sSQL += vbNewLine + " " & vbTab & "AND [GLCalendar].[GLPeriod] = @Period  "

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Returns 0 without querying when lDebtorID is below 1, when no row comes back, or when the
    ''' computed balance is NULL.
    ''' </summary>
    Public Shared Function GetOpeningBalance(ByVal lDebtorID As Long, ByVal sPeriod As String, ByVal bInclChildDebtors As Boolean, ByVal typConnection As IConnectionVars) As Decimal

        Dim dclOpeningBalance As Decimal = 0

        Try
            If lDebtorID < 1 Then Exit Function

            Dim dtsReturn As New DataSet

            With typConnection.dbcConnector
                dtsReturn = .GetDataSet(clsDebtorTransaction.GetSQL_OpeningBalance(lDebtorID, sPeriod, bInclChildDebtors, typConnection))
                Select Case .DatasetIsEmpty(dtsReturn)
                    Case TrueFalseErrorType.Err
                        typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)

                    Case TrueFalseErrorType.True
                    Case Else

                        ' The balance is only converted when it is not NULL, so 0 stays the answer
                        ' otherwise.
                        If Not IsDBNull(dtsReturn.Tables(0).Rows(0).Item("OpeningBalance")) Then
                            dclOpeningBalance = CDec(dtsReturn.Tables(0).Rows(0).Item("OpeningBalance"))
                        End If
                End Select
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dclOpeningBalance

    End Function

    ''' <summary>
    ''' Builds a query for a debtor's balance at the start of sPeriod: the latest stored yearly
    ''' balance minus every movement from sPeriod to the end of that period's year.
    ''' </summary>
    Public Shared Function GetSQL_OpeningBalance(ByVal lDebtorID As Long, ByVal sPeriod As String, ByVal bInclChildDebtors As Boolean, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL += vbNewLine + " DECLARE @GLPeriod AS NVarchar(20) "
            sSQL += vbNewLine + " DECLARE @GLCurrentYearID as bigint "
            sSQL += vbNewLine + " DECLARE @DebtorID AS BIGINT "
            sSQL += vbNewLine + " DECLARE @InclChildDebtors AS INT "
            sSQL += vbNewLine + " SET @GLPeriod = " & typConnection.dbcConnector.Str2SQL(sPeriod)
            sSQL += vbNewLine + " SET @DebtorID = " & lDebtorID
            If bInclChildDebtors Then
                sSQL += vbNewLine + " SET @InclChildDebtors = 1 "
            Else
                sSQL += vbNewLine + " SET @InclChildDebtors = 0 "
            End If

            ' The year of the requested period limits both the yearly and the monthly subqueries.
            sSQL += vbNewLine + " SET @GLCurrentYearID = (SELECT YearID FROM FMS_GL_Calendar WHERE GLPeriod = @GLPeriod) "
            sSQL += vbNewLine + " SELECT "
            ' The CASE expressions treat missing figures as 0. For example, a yearly balance of
            ' 1000 with 300 of movements in and after the period gives an opening balance of 700.
            sSQL += vbNewLine + " " & vbTab & "CASE WHEN YearlyMovements.CurrentBalance IS NULL THEN "
            sSQL += vbNewLine + " " & vbTab & vbTab & "0 "
            sSQL += vbNewLine + " " & vbTab & "ELSE "
            sSQL += vbNewLine + " " & vbTab & vbTab & "YearlyMovements.CurrentBalance "
            sSQL += vbNewLine + " " & vbTab & "END "
            sSQL += vbNewLine + " " & vbTab & "- "
            sSQL += vbNewLine + " " & vbTab & "CASE WHEN MonthlyMovements.TotalMovements IS NULL THEN "
            sSQL += vbNewLine + " " & vbTab & vbTab & "0 "
            sSQL += vbNewLine + " " & vbTab & "ELSE "
            sSQL += vbNewLine + " " & vbTab & vbTab & "MonthlyMovements.TotalMovements "
            sSQL += vbNewLine + " " & vbTab & "END AS [OpeningBalance] "
            sSQL += vbNewLine + " FROM "
            sSQL += vbNewLine + " ( "
            sSQL += vbNewLine + " " & vbTab & "SELECT sum(fms_debtoryearlymovement.currentbalance) AS CurrentBalance, 1 as RecordNo "
            sSQL += vbNewLine + " " & vbTab & "FROM "
            sSQL += vbNewLine + " " & vbTab & vbTab & "fms_debtoryearlymovement "
            sSQL += vbNewLine + " " & vbTab & "INNER JOIN "
            sSQL += vbNewLine + " " & vbTab & "( "
            ' For each debtor this takes the newest yearly movement row at or before the current
            ' year, so a debtor with no row for this year uses its latest earlier year's balance.
            sSQL += vbNewLine + " " & vbTab & vbTab & "select max(fms_debtoryearlymovement.glyearid) as glyearid, fms_debtoryearlymovement.debtorid  "
            sSQL += vbNewLine + " " & vbTab & vbTab & "from fms_debtoryearlymovement "
            sSQL += vbNewLine + " " & vbTab & vbTab & "inner join debtor on debtor.id = fms_debtoryearlymovement.debtorid "
            sSQL += vbNewLine + " " & vbTab & vbTab & "where (debtor.id = @DebtorID OR Debtor.ParentID = (CASE WHEN @InclChildDebtors = 1 THEN @DebtorID ELSE -1 END)) "
            sSQL += vbNewLine + " " & vbTab & vbTab & "and fms_debtoryearlymovement.GLyearid <= @GLCurrentYearID "
            sSQL += vbNewLine + " " & vbTab & vbTab & "group by fms_debtoryearlymovement.debtorid "
            sSQL += vbNewLine + " " & vbTab & ") as DebtorYears on DebtorYears.GLYearID = fms_debtoryearlymovement.GLYearID  "
            sSQL += vbNewLine + " " & vbTab & "and fms_debtoryearlymovement.debtorid  = debtoryears.debtorid "
            sSQL += vbNewLine + " ) AS YearlyMovements "
            sSQL += vbNewLine + " LEFT JOIN "
            sSQL += vbNewLine + " ( "
            ' All seven movement types are added together, so the subtraction backs out every kind
            ' of posting.
            sSQL += vbNewLine + " " & vbTab & "select sum(mtdinvoices + mtdcredits + mtdsettlementdiscounts + mtdreceipts + mtdjournals + MTDAdjustments + MTDWithholdingTax) as TotalMovements, 1 AS RecordNo "
            sSQL += vbNewLine + " " & vbTab & "from fms_debtormonthlymovement "
            sSQL += vbNewLine + " " & vbTab & "left join fms_gl_calendar on fms_gl_calendar.id = fms_debtormonthlymovement.glperiodid "
            sSQL += vbNewLine + " " & vbTab & "inner join debtor on debtor.id = fms_debtormonthlymovement.debtorid "
            sSQL += vbNewLine + " " & vbTab & "where (debtor.id = @DebtorID OR Debtor.ParentID = (CASE WHEN @InclChildDebtors = 1 THEN @DebtorID ELSE -1 END)) "
            ' GLPeriod codes are compared as strings, which orders correctly for equal-length
            ' year-then-period codes such as "202403" >= "202401".
            sSQL += vbNewLine + " " & vbTab & "and fms_gl_calendar.glperiod >= @GLPeriod "
            sSQL += vbNewLine + " " & vbTab & "and fms_gl_calendar.YearID = @GLCurrentYearID "
            ' Both subqueries aggregate without GROUP BY and tag their single row with RecordNo 1,
            ' so the LEFT JOIN pairs exactly one row with one row and the query always returns one
            ' result.
            sSQL += vbNewLine + " ) AS MonthlyMovements ON MonthlyMovements.RecordNo = YearlyMovements.RecordNo "

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Sets ShownOnStatement to Yes on the transactions that belong on the statement for lPeriodID
    ''' and returns ExecSQL's result, or False on an exception.
    ''' </summary>
    Public Shared Function UpdateStatementedFlag(ByVal lDebtorID As Long, ByVal lPeriodID As Long, ByVal bIncludeChildren As Boolean, ByVal typConnection As IConnectionVars) As Boolean

        Dim bResult As Boolean

        Try

            Dim sSQL As String = ""
            sSQL = " UPDATE FMS_DebtorTransaction SET ShownOnStatement = " & YesNoType.Yes
            sSQL += " FROM FMS_DebtorTransaction AS DbtrTxn "
            sSQL += " INNER JOIN Debtor ON Debtor.ID = DbtrTxn.DebtorID "
            sSQL += " WHERE DbtrTxn.GLPeriodID <= " & lPeriodID
            ' A row qualifies when it was posted in or before the period and was either settled in
            ' or after that period or is still open. Open rows hold 0 or -1, which is why the test
            ' is "< 1".
            sSQL += " AND (DbtrTxn.GLPeriodID_FullyPaid_Allocated >= " & lPeriodID & " OR DbtrTxn.GLPeriodID_FullyPaid_Allocated < 1) "
            sSQL += " AND ([DbtrTxn].[DebtorID] = " & lDebtorID
            If bIncludeChildren Then
                ' Period IDs are compared numerically, so this relies on later GL periods having
                ' larger IDs.
                sSQL += " OR " & lDebtorID & " = [Debtor].[ParentID] "
            End If
            sSQL += " ) "
            ' Rows flagged HideOnStatement are never marked, even when they match every other
            ' condition.
            sSQL += " AND HideOnStatement = " & YesNoType.No

            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Finds a document's originating transaction, where the Param NumField1 of its document type
    ''' matches eDocumentType and that of its transaction type matches eDocRefType. It returns the
    ''' document's original amount and the sum of all its transaction amounts through the ByRef
    ''' arguments.
    ''' </summary>
    Public Shared Function GetDebtorDocumentBalance(ByVal eDocumentType As eDebtorTransactionRecordType, ByVal eDocRefType As eDocumentReferenceType, ByVal lDocumentID As Long, ByRef decOriginalValue As Decimal, ByRef decDocumentBalance As Decimal, ByVal typConnection As IConnectionVars) As Boolean

        Dim bResult As Boolean
        Try
            Dim sSQL As String = ""
            ' Both outputs are reset first, so a failed or empty lookup leaves them at 0 and
            ' returns False.
            decOriginalValue = 0
            decDocumentBalance = 0

            sSQL += " SELECT "
            sSQL += "   Txn.OriginalAmount "
            sSQL += " , Totals.TxnTotal "
            sSQL += " FROM FMS_DebtorTransaction Txn"
            sSQL += " LEFT JOIN Param DocType ON DocType.ID = Txn.DocumentTypeID"
            sSQL += " LEFT JOIN Param TxnType ON TxnType.ID = Txn.TransactionTypeID"
            ' The Totals subquery sums every transaction of the document regardless of transaction
            ' type. For example, an originating 1000 followed by -400 and -100 gives
            ' OriginalAmount 1000 and TxnTotal 500.
            sSQL += " LEFT JOIN ( "
            sSQL += "     SELECT "
            sSQL += "         DocumentReferenceID"
            sSQL += "       , DocType.NumField1 AS DocType"
            sSQL += "       , SUM( TransactionAmount) AS TxnTotal"
            sSQL += "     FROM FMS_DebtorTransaction Txn"
            sSQL += "     LEFT JOIN Param DocType ON DocType.ID = Txn.DocumentTypeID"
            sSQL += "     WHERE DocumentReferenceID = " & lDocumentID
            sSQL += "     AND   DocType.NumField1 = " & eDocumentType
            sSQL += "     GROUP BY DocumentReferenceID, DocType.NumField1"
            sSQL += " ) AS Totals ON Totals.DocumentReferenceID = Txn.DocumentReferenceID AND Totals.DocType = DocType.NumField1"
            sSQL += " WHERE Txn.DocumentReferenceID = " & lDocumentID
            sSQL += " AND   DocType.NumField1 = " & eDocumentType
            ' Only rows whose transaction type code equals eDocRefType are returned, so the
            ' original amount comes from the originating row and not from the later settlement
            ' rows.
            sSQL += " AND   TxnType.NumField1 = " & eDocRefType

            Dim dtsDocumentBalance As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDocumentBalance)
                Case TrueFalseErrorType.Err
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case Else
                    ' When several rows match, only the first is read.
                    With dtsDocumentBalance.Tables(0).Rows(0)
                        decOriginalValue = .Item("OriginalAmount")
                        decDocumentBalance = .Item("TxnTotal")
                    End With
                    bResult = True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

End Class
