' Runs the finance routines of DBStructure end to end against a new database for each test, then
' reads the tables back and compares them with expected values. Each test first calls the private
' StartWithNewDatabase below, which adds the GL year FY27, the periods November and December 2026
' (IDs 1 and 2) and GST at 10%. It then inserts whatever else the case needs with plain SQL or
' through AddDebtor and AddCreditor, and calls the routine under test. Every test shares
' gtypConnection and the message history of gchlHandler. Rows are compared as strings with their
' columns joined by "|", and any switch to a comma-decimal culture is undone in a Finally.
Imports Client
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Finance: general journals saved and posted to the GL's monthly and yearly movements;
''' debtor invoices and credit notes saved and posted to the debtors ledger; invoice runs; creditor
''' invoices entered and posted; cash receipts; debtor journals posted; bank reconciliations saved
''' with their lines; GL budget files imported. Each test starts the client on a new database.
''' </summary>
Public Class FinanceTests

    ''' <summary>
    ''' Two approved journals are posted twice and then one is reversed. GJ1 balances (250.4 and
    ''' -250.4) and GJ2 does not (50 and -40). A tax journal is also posted with no BAS period set
    ''' up.
    ''' </summary>
    <Fact>
    Public Sub PostJournal_MovesTheGLOnce_LeavesAnUnbalancedJournalUnposted_AndReverseBacksItOut()
        ' Each test passes its own database name, so no test reuses the data of another.
        StartWithNewDatabase("FinanceTest")

        ' The GL set-up a user enters first (beside the year and its periods): two accounts, a location.
        With gtypConnection.dbcConnector
            ' Inserted in this order, account 1000 gets GL_AccountID 1 and account 4000 gets ID 2.
            ' The journal lines below refer to them by those IDs, and the location HO is ID 1.
            For Each sAccountNo As String In {"1000", "4000"}
                Assert.True(.ExecSQL("INSERT INTO [FMS_GL_Account] ([GL_AccountNo]) VALUES (@No)", New Hashtable From {{"@No", sAccountNo}}))
            Next
            Assert.True(.ExecSQL("INSERT INTO [FMS_GL_Location] ([Code], [Description]) VALUES ('HO', 'Head office')"))
        End With

        ' Looked up once: every journal is saved as approved, and the checks below compare against
        ' this same ID.
        Dim lApprovedID As Long = DBStructure.clsParamVar.GetID(gtypConnection, "JOURNAL_REVIEW_PROCESS_STATUS", eJournalReviewProcessStatus.Approved)
        ' The journals to post, one row each with its ID and number, as PostJournal reads them.
        Dim dtbJournals As New DataTable
        dtbJournals.Columns.Add("ID", GetType(Long))
        dtbJournals.Columns.Add("JournalNo", GetType(String))
        ' The first element of each pair is also the header's Amount. GJ1 nets to 0, while GJ2
        ' nets to 50 + (-40) = 10.
        For Each nAmounts As Decimal() In {New Decimal() {250.4D, -250.4D}, New Decimal() {50D, -40D}}
            ' The number is built from the row count before the add: 0 + 1 gives GJ1 and 1 + 1
            ' gives GJ2. GL_PeriodID 2 is December 2026.
            Dim typJournal As New cls_FMS_JournalHeader With {
                .JournalNo = "GJ" & (dtbJournals.Rows.Count + 1), .JournalDescription = "Month end accrual", .GL_PeriodID = 2,
                .JournalTypeID = DBStructure.clsParamVar.GetID(gtypConnection, "JOURNAL_TYPE", eJournalType.GeneralJournal),
                .ReviewProcessStatusID = lApprovedID, .Amount = nAmounts(0),
                .JournalDetail = {New cls_FMS_JournalDetail With {.GL_AccountID = 1, .GL_LocationID = 1, .Amount = nAmounts(0)},
                                  New cls_FMS_JournalDetail With {.GL_AccountID = 2, .GL_LocationID = 1, .Amount = nAmounts(1)}}}
            ' SaveJournal fills in typJournal.ID, which the next line reads, so the row must be
            ' added after the save.
            Assert.True(DBStructure.clsJournalFunction.SaveJournal(typJournal, Nothing, False, enumFormOpeningMode.ADD, #12/15/2026#, 0, gtypConnection))
            dtbJournals.Rows.Add(typJournal.ID, typJournal.JournalNo)
        Next

        ' Posted twice: the second run finds GJ1 posted already and moves nothing.
        Assert.True(DBStructure.clsJournalPosting.PostJournal(dtbJournals, gtypConnection))
        ' The 10 in the message is GJ2's line total, 50 - 40. Its posting is held back while GJ1
        ' still posts in the same call.
        Assert.Contains("GJ2 does not balance (total 10)", gchlHandler.GetMessageHistory())
        ' The second call must not post GJ1 again. The movement totals below stay at 250.4 instead
        ' of doubling to 500.8.
        Assert.True(DBStructure.clsJournalPosting.PostJournal(dtbJournals, gtypConnection))

        With gtypConnection.dbcConnector
            ' Each monthly row is joined as period|account|location|amount, with every column run
            ' through CDec so that the IDs print without decimals.
            Dim dtbMonthly As DataTable = .GetDataSet("SELECT [GLPeriodID], [GLAccountID], [GLLocationID], [MTDMovementAmount] FROM [FMS_GL_MonthlyMovement] ORDER BY [GLAccountID]").Tables(0)
            ' Only GJ1's two lines show up, both in period 2 at location 1. GJ2 added nothing.
            Assert.Equal({"2|1|1|250.4", "2|2|1|-250.4"}, dtbMonthly.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(o) CDec(o)))))
            Dim dtbYearly As DataTable = .GetDataSet("SELECT [GLYearID], [GLAccountID], [YTDMovementAmount] FROM [FMS_GL_YearlyMovement] ORDER BY [GLAccountID]").Tables(0)
            ' Year 1 is FY27, the only year set up, and it carries the same 250.4 and -250.4 to
            ' date.
            Assert.Equal({"1|1|250.4", "1|2|-250.4"}, dtbYearly.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(o) CDec(o)))))

            Dim dtbHeaders As DataTable = .GetDataSet("SELECT [JournalNo], [BatchNo], [ReviewProcessStatusID], [PostedDate] FROM [FMS_JournalHeader] ORDER BY [ID]").Tables(0)
            ' The first batch number has eight digits and is zero-padded. Row 0 is GJ1, because
            ' the headers are ordered by ID.
            Assert.Equal("00000001", dtbHeaders.Rows(0)("BatchNo"))
            Assert.Equal(DBStructure.clsParamVar.GetID(gtypConnection, "JOURNAL_REVIEW_PROCESS_STATUS", eJournalReviewProcessStatus.Posted), CLng(dtbHeaders.Rows(0)("ReviewProcessStatusID")))
            Assert.False(IsDBNull(dtbHeaders.Rows(0)("PostedDate")))
            ' GJ2 keeps its approved status and stays without a posted date.
            Assert.Equal(lApprovedID, CLng(dtbHeaders.Rows(1)("ReviewProcessStatusID")))
            Assert.True(IsDBNull(dtbHeaders.Rows(1)("PostedDate")))

            ' Reversed: the movements are backed out and GJ1 is open to posting again.
            dtbJournals.Rows.RemoveAt(1)
            ' Called with the two extra arguments False and True, which the test takes as a
            ' reversal of the journals listed.
            Assert.True(DBStructure.clsJournalPosting.PostJournal(dtbJournals, gtypConnection, False, True))
            ' The movement rows are kept but netted back to zero: 250.4 - 250.4 = 0 for every MTD
            ' and YTD amount. The single distinct value is 0, and an empty result would fail.
            Assert.Equal({0D}, .GetDataSet("SELECT [MTDMovementAmount] FROM [FMS_GL_MonthlyMovement] UNION ALL SELECT [YTDMovementAmount] FROM [FMS_GL_YearlyMovement]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).Distinct())
            dtbHeaders = .GetDataSet("SELECT [BatchNo], [PostedDate] FROM [FMS_JournalHeader] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", dtbJournals.Rows(0)("ID")}}).Tables(0)
            ' After the reversal the batch number is an empty string rather than NULL, and the
            ' posted date is NULL again, so GJ1 can be posted anew.
            Assert.Equal("", dtbHeaders.Rows(0)("BatchNo"))
            Assert.True(IsDBNull(dtbHeaders.Rows(0)("PostedDate")))
        End With

        ' A tax journal dated where no BAS period is set up gets no BAS entries, so it is not posted either.
        Dim typTaxJournal As New cls_FMS_JournalHeader With {
            .JournalNo = "TJ1", .JournalDescription = "GST adjustment", .GL_PeriodID = 2,
            .JournalTypeID = DBStructure.clsParamVar.GetID(gtypConnection, "JOURNAL_TYPE", eJournalType.TaxJournal),
            .ReviewProcessStatusID = lApprovedID, .Amount = 80D,
            .JournalDetail = {New cls_FMS_JournalDetail With {.GL_AccountID = 1, .GL_LocationID = 1, .Amount = 80D},
                              New cls_FMS_JournalDetail With {.GL_AccountID = 2, .GL_LocationID = 1, .Amount = -80D}}}
        ' The tax journal is dated 15 December like the others. No FMS_BAS_Calendar row covers
        ' that date in this test.
        Assert.True(DBStructure.clsJournalFunction.SaveJournal(typTaxJournal, Nothing, False, enumFormOpeningMode.ADD, #12/15/2026#, 0, gtypConnection))
        dtbJournals.Rows.Clear()
        dtbJournals.Rows.Add(typTaxJournal.ID, typTaxJournal.JournalNo)
        ' PostJournal still returns True even though the tax journal is held back, so the outcome
        ' is checked in the table instead.
        Assert.True(DBStructure.clsJournalPosting.PostJournal(dtbJournals, gtypConnection))
        Assert.True(IsDBNull(Scalar("SELECT [PostedDate] FROM [FMS_JournalHeader] WHERE [ID] = @ID", New Hashtable From {{"@ID", typTaxJournal.ID}})))
        ' The monthly movements all stay at the 0 left by the reversal above.
        Assert.Equal({0D}, ReadLines("SELECT [MTDMovementAmount] FROM [FMS_GL_MonthlyMovement]").Select(Function(s) CDec(s)).Distinct())
    End Sub

    ''' <summary>
    ''' INV1, CN1 and INV2 are updated to debtor C100. INV2 falls in November, which is closed for
    ''' debtors invoicing, so only the two December documents post.
    ''' </summary>
    <Fact>
    Public Sub InvoiceUpdate_PostsInvoicesAndCreditNotesToTheDebtor_AndLeavesOneInAClosedPeriod()
        StartWithNewDatabase("FinanceInvoiceTest")

        ' Set up first: 30-day trading terms, a debtor on them, a BAS quarter, and November closed
        ' for debtors invoicing. Then the invoices entered: INV1 and credit note CN1 in December,
        ' INV2 in November.
        Dim lTermsID, lG01ID As Long
        With gtypConnection.dbcConnector
            ' The debtor's terms: NumField1 holds the 30 days that the due dates below are worked
            ' from.
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRADING_TERMS', '30D', '30 days', 30)"))
            ' Identity is read right after the insert it belongs to. Any later insert would
            ' replace the value.
            lTermsID = .Identity
            lG01ID = DBStructure.clsBASCategory.GetBASCategoryID(eBASCategories.G01, gtypConnection)
            Assert.True(.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [TermsID]) VALUES ('C100', 'Coastal Freight', @TermsID)", New Hashtable From {{"@TermsID", lTermsID}}))
            ' A BAS quarter from 1 October to 31 December 2026, so all three invoice dates fall
            ' inside it.
            Assert.True(.ExecSQL("INSERT INTO [FMS_BAS_Calendar] ([PeriodStartDate], [PeriodEndDate]) VALUES (@Start, @End)", New Hashtable From {{"@Start", #10/1/2026#}, {"@End", #12/31/2026#}}))
            ' Period ID 1 is November. Its DebtorsInvoicingStatusID is set to the CLOSED status,
            ' so INV2 of 20 November cannot be updated.
            Assert.True(.ExecSQL("UPDATE [FMS_GL_Calendar] SET [DebtorsInvoicingStatusID] = @Closed WHERE [ID] = 1",
                                 New Hashtable From {{"@Closed", DBStructure.clsParamVar.GetID(gtypConnection, "GL_PERIOD_STATUS", eGL_Period_Status.CLOSED)}}))
        End With
        Dim dtbInvoices As New DataTable
        dtbInvoices.Columns.Add("ID", GetType(Long))
        ' Each entry holds the number, record type, date, gross total and tax. SubTotal is worked
        ' out as gross minus tax: 110 - 10 = 100, 22 - 2 = 20 and 55 - 5 = 50.
        For Each oInvoice As Object() In {New Object() {"INV1", eInvoiceRecordType.Invoice, #12/10/2026#, 110D, 10D},
                                          New Object() {"CN1", eInvoiceRecordType.CreditNotes, #12/12/2026#, 22D, 2D},
                                          New Object() {"INV2", eInvoiceRecordType.Invoice, #11/20/2026#, 55D, 5D}}
            Assert.True(DBStructure.clsInvoiceHeader.InsertFMS_InvoiceHeader(New cls_FMS_InvoiceHeader With {
                .InvoiceNo = oInvoice(0), .Type_InvCred = DBStructure.clsParamVar.GetID(gtypConnection, "INVOICE_RECORD_TYPE", oInvoice(1)), .DateField1 = oInvoice(2),
                .CustID = 1, .CustCode = "C100", .CustName = "Coastal Freight", .TotalAmount = oInvoice(3), .TotalTax = oInvoice(4), .SubTotal = oInvoice(3) - oInvoice(4)}, gtypConnection))
            ' The Identity of the header just inserted becomes the row for the update list.
            dtbInvoices.Rows.Add(gtypConnection.dbcConnector.Identity)
        Next

        ' A new, unshown ProgressBar and Label satisfy the method's progress arguments.
        Assert.True(DBStructure.clsInvoiceUpdate.GenerateInvoiceUpdate(dtbInvoices, New ProgressBar, New Label, gtypConnection, False))

        With gtypConnection.dbcConnector
            ' The balance is 110 - 22 = 88. The credit note counts negative, and INV2's 55 is
            ' missing because its period is closed.
            Assert.Equal(88D, CDec(.GetDataSet("SELECT [CurrentBalance] FROM [Debtor] WHERE [ID] = 1").Tables(0).Rows(0)(0)))
            Dim dtbTransactions As DataTable = .GetDataSet("SELECT [DocumentReferenceID], [TransactionAmount], [ClosingBalanceAmount], [GLPeriodID], [DueDate] FROM [FMS_DebtorTransaction] ORDER BY [ID]").Tables(0)
            ' Due dates are the document date plus 30 days: 10 December gives 9 January 2027 and
            ' 12 December gives 11 January 2027. The credit note's transaction and closing balance
            ' are -22.
            Assert.Equal({"1|110|110|2|2027-01-09", "2|-22|-22|2|2027-01-11"}, dtbTransactions.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", CDec(r(0)), CDec(r(1)), CDec(r(2)), CDec(r(3)), CDate(r(4)).ToString("yyyy-MM-dd"))))
            ' A single monthly row for period 2 holds the invoices (110) apart from the credits
            ' (-22).
            Assert.Equal("2|110|-22", String.Join("|", .GetDataSet("SELECT [GLPeriodID], [MTDInvoices], [MTDCredits] FROM [FMS_DebtorMonthlyMovement]").Tables(0).Rows.Cast(Of DataRow).Single().ItemArray.Select(Function(o) CDec(o))))
            ' The yearly row for year 1 repeats the two totals and carries the resulting balance
            ' of 88.
            Assert.Equal("1|110|-22|88", String.Join("|", .GetDataSet("SELECT [GLYearID], [YTDInvoices], [YTDCredits], [CurrentBalance] FROM [FMS_DebtorYearlyMovement]").Tables(0).Rows.Cast(Of DataRow).Single().ItemArray.Select(Function(o) CDec(o))))
            Dim dtbBAS As DataTable = .GetDataSet("SELECT [DocID], [BASCategoryID], [NetAmount], [GSTAmount], [GrossAmount] FROM [FMS_BAS_Detail] ORDER BY [ID]").Tables(0)
            ' Both documents land in BAS category G01 with net, GST and gross, the credit note
            ' negated: 100|10|110 and -20|-2|-22.
            Assert.Equal({"1|" & lG01ID & "|100|10|110", "2|" & lG01ID & "|-20|-2|-22"}, dtbBAS.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(o) CDec(o)))))
            Dim dtbHeaders As DataTable = .GetDataSet("SELECT [InvoiceUpdated], [GLPeriodID] FROM [FMS_InvoiceHeader] ORDER BY [ID]").Tables(0)
            ' INV1 and CN1 are flagged updated in period 2. INV2 keeps 0 in both, as it was never
            ' processed.
            Assert.Equal({"1|2", "1|2", "0|0"}, dtbHeaders.Rows.Cast(Of DataRow).Select(Function(r) r(0) & "|" & r(1)))
        End With
    End Sub

    ''' <summary>
    ''' An invoice with two lines and one GL distribution is saved and posted. A second invoice is
    ''' then saved twice under de-DE to check the decimal point in the stored amounts.
    ''' </summary>
    <Fact>
    Public Sub SaveInvoice_OfTwoLines_IsPostedToTheDebtorsBalance()
        StartWithNewDatabase("FinanceSaveInvoiceTest")
        Dim lDebtorID As Long = AddDebtor("C200", "Harbour Traders")
        ' The sales account, as a user sets up the chart of accounts: the account, its GL account.
        With gtypConnection.dbcConnector
            ' Identity after this insert is the FMS_Account ID, which the GL account row links to.
            ' As the first GL account, that row gets GL_AccountID 1, the ID used by the
            ' distribution below.
            Assert.True(.ExecSQL("INSERT INTO [FMS_Account] ([AccountNo], [AccountName]) VALUES ('4100', 'Storage income')"))
            Assert.True(.ExecSQL("INSERT INTO [FMS_GL_Account] ([AccountID], [GL_AccountNo]) VALUES (@AccountID, '4100')", New Hashtable From {{"@AccountID", .Identity}}))
        End With

        Dim typInvoice As New cls_FMS_InvoiceHeader With {
            .Type_InvCred = DBStructure.clsParamVar.GetID(gtypConnection, "INVOICE_RECORD_TYPE", eInvoiceRecordType.Invoice), .DateField1 = #12/5/2026#,
            .CustID = lDebtorID, .CustCode = "C200", .CustName = "Harbour Traders", .SubTotal = 300D, .TotalTax = 30D, .TotalAmount = 330D,
            .InvoiceLines = {New cls_FMS_InvoiceLines With {.LineID = 1, .Qty = 2, .Amount = 100, .TextField1 = "Pallet storage"},
                             New cls_FMS_InvoiceLines With {.LineID = 2, .Qty = 1, .Amount = 100, .TextField1 = "Handling"}},
            .InvoiceDistributions = {New cls_FMS_InvoiceDistribution With {.GL_AccountID = 1, .GL_LocationID = 1, .Amount = 300, .Description = "Storage and handling"}}}
        ' The message history is the assert's failure text, so a refusal shows why.
        Assert.True(DBStructure.clsInvoice.SaveInvoice(typInvoice, gtypConnection), gchlHandler.GetMessageHistory())
        Assert.Equal(2, DBStructure.clsInvoice.GetInvoiceLines(typInvoice.ID, gtypConnection).Count)
        Dim dtvDistributions As DataView = DBStructure.clsInvoice.GetGLDistributions(typInvoice, gtypConnection)
        ' GetGLDistributions brings back the account number and name of the linked FMS_Account
        ' next to the distributed amount.
        Assert.Equal("4100|Storage income|300", dtvDistributions(0)("AccountNo") & "|" & dtvDistributions(0)("AccountName") & "|" & CDec(dtvDistributions(0)("Amount")))

        Dim dtbInvoices As New DataTable
        dtbInvoices.Columns.Add("ID", GetType(Long))
        dtbInvoices.Rows.Add(typInvoice.ID)
        Assert.True(DBStructure.clsInvoiceUpdate.GenerateInvoiceUpdate(dtbInvoices, New ProgressBar, New Label, gtypConnection, False), gchlHandler.GetMessageHistory())
        ' The balance equals the invoice's gross of 330: 300 net plus 30 tax.
        Assert.Equal(330D, CDec(Scalar("SELECT [CurrentBalance] FROM [Debtor] WHERE [ID] = @ID", New Hashtable From {{"@ID", lDebtorID}})))

        ' One with cents, saved and saved again under a comma-decimal culture: its amounts still go into the SQL with a point.
        typInvoice = New cls_FMS_InvoiceHeader With {
            .Type_InvCred = DBStructure.clsParamVar.GetID(gtypConnection, "INVOICE_RECORD_TYPE", eInvoiceRecordType.Invoice), .DateField1 = #12/6/2026#,
            .CustID = lDebtorID, .CustCode = "C200", .CustName = "Harbour Traders", .SubTotal = 12.5D, .TotalTax = 1.25D, .TotalAmount = 13.75D,
            .InvoiceLines = {New cls_FMS_InvoiceLines With {.LineID = 1, .Qty = 2.5, .Amount = 12.5, .NumField2 = 12.5, .NumField3 = 1.25, .TextField1 = "Pallet storage"}},
            .InvoiceDistributions = {New cls_FMS_InvoiceDistribution With {.GL_AccountID = 1, .GL_LocationID = 1, .Amount = 12.5, .Description = "Storage"}}}
        ' The thread's culture is saved so that the Finally can put it back for the asserts below
        ' and for later tests.
        Dim culSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE, 12.5 formats as "12,5". A saved value read back as 12.5 shows the amount
        ' reached the SQL with a point.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(DBStructure.clsInvoice.SaveInvoice(typInvoice, gtypConnection), gchlHandler.GetMessageHistory())
            ' The second save passes the same header, whose ID the first save set, with new tax
            ' and gross: 1.25 becomes 1.3 and 13.75 becomes 13.8.
            typInvoice.TotalTax = 1.3D
            typInvoice.TotalAmount = 13.8D
            Assert.True(DBStructure.clsInvoice.SaveInvoice(typInvoice, gtypConnection), gchlHandler.GetMessageHistory())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culSaved
        End Try
        ' Exactly one header row comes back, carrying the second save's values, so the resave
        ' updated the row it had already written.
        Assert.Equal({"12.5|1.3|13.8"}, ReadLines("SELECT [SubTotal], [TotalTax], [TotalAmount] FROM [FMS_InvoiceHeader] WHERE [ID] = @ID", , New Hashtable From {{"@ID", typInvoice.ID}}))
        ' The single line is still there once with its fractional quantity of 2.5, not duplicated
        ' by the resave.
        Assert.Equal({"2.5|12.5|12.5|1.25"}, ReadLines("SELECT [Qty], [Amount], [NumField2], [NumField3] FROM [FMS_InvoiceLines] WHERE [InvoiceHeaderID] = @ID", , New Hashtable From {{"@ID", typInvoice.ID}}))
        Assert.Equal({"12.5"}, ReadLines("SELECT [Amount] FROM [FMS_InvoiceDistribution] WHERE [InvoiceHeaderID] = @ID", , New Hashtable From {{"@ID", typInvoice.ID}}))
    End Sub

    ''' <summary>
    ''' An invoice run turns two pre-invoices into invoices. With AUTO_UPDATE later switched on, a
    ''' second run's invoice is posted to the debtor as well.
    ''' </summary>
    <Fact>
    Public Sub InvoiceRun_MakesAnInvoiceOfEachPreInvoice_AndIsFlaggedInvoiced()
        StartWithNewDatabase("FinanceInvoiceRunTest")
        Dim lDebtorID As Long = AddDebtor("C300", "Inland Storage")

        Dim typRun As New cls_FMS_InvoiceRun With {.RunTypeID = DBStructure.clsParamVar.GetID(gtypConnection, "INVOICE_RUN_TYPE", eInvoiceRunType.Consignment), .RunDate = #12/20/2026#, .FromDate = #12/1/2026#, .UpToDate = #12/19/2026#}
        ' The run number is generated from the InvoiceRun auto-number and passed in parentheses.
        ' The check further down expects IR000001 for this first run.
        Assert.True(DBStructure.clsInvoiceRun.InsertFMS_InvoiceRun(typRun, gtypConnection, "(" & DBStructure.clsCommonFunctions.GenerateNumber(DBStructure.clsAutoNumber.InvoiceRun, gtypConnection) & ")"), gchlHandler.GetMessageHistory())
        Dim lRunID As Long = gtypConnection.dbcConnector.Identity
        ' The run's pre-invoices, as the pre-invoicing of the consignments writes them: two, a line each.
        Dim lstInfo As New List(Of cls_InvoiceInfo)
        With gtypConnection.dbcConnector
            For Each decAmount As Decimal In {55D, 110D}
                ' Net and tax are taken back out of the gross at 10% GST: 55 / 1.1 = 50 and 55 /
                ' 11 = 5, and for 110, 100 and 10.
                Assert.True(.ExecSQL("INSERT INTO [FMS_PreInvoiceHeader] ([InvoiceRunID], [CustID], [CustCode], [CustName], [Type_InvCred], [SubTotal], [TotalTax], [TotalAmount]) VALUES (@RunID, @DebtorID, 'C300', 'Inland Storage', @TypeID, @Net, @Tax, @Gross)",
                                     New Hashtable From {{"@RunID", lRunID}, {"@DebtorID", lDebtorID}, {"@TypeID", DBStructure.clsParamVar.GetID(gtypConnection, "INVOICE_RECORD_TYPE", eInvoiceRecordType.Invoice)}, {"@Net", decAmount / 1.1D}, {"@Tax", decAmount / 11D}, {"@Gross", decAmount}}))
                ' Each pre-invoice header's ID is collected so CreateInvoice knows which ones to
                ' convert.
                lstInfo.Add(New cls_InvoiceInfo With {.ID = gtypConnection.dbcConnector.Identity})
                Assert.True(.ExecSQL("INSERT INTO [FMS_PreInvoiceLines] ([PreInvoiceHeaderID], [LineID], [Qty], [Amount], [Notes]) VALUES (@HeaderID, 1, 1, @Gross, 'Freight')", New Hashtable From {{"@HeaderID", lstInfo.Last.ID}, {"@Gross", decAmount}}))
            Next
        End With

        ' The run date of 20 December is also the invoice date handed to CreateInvoice.
        Assert.True(DBStructure.clsInvoice.CreateInvoice(lRunID, #12/20/2026#, lstInfo.ToArray, New ProgressBar, New Label, gtypConnection), gchlHandler.GetMessageHistory())
        With gtypConnection.dbcConnector
            Dim dtbInvoices As DataTable = .GetDataSet("SELECT [InvoiceNo], [InvoiceRunID], [TotalAmount] FROM [FMS_InvoiceHeader] ORDER BY [ID]").Tables(0)
            ' The invoices are numbered in the order of the pre-invoices, 00000001 for 55 and
            ' 00000002 for 110, both tied to the run.
            Assert.Equal({"00000001|" & lRunID & "|55", "00000002|" & lRunID & "|110"}, dtbInvoices.Rows.Cast(Of DataRow).Select(Function(r) r(0) & "|" & r(1) & "|" & CDec(r(2))))
            Assert.Equal(2, .GetDataSet("SELECT [ID] FROM [FMS_InvoiceLines]").Tables(0).Rows.Count)
            ' Once converted, the pre-invoice headers are gone.
            Assert.Equal(0, .GetDataSet("SELECT [ID] FROM [FMS_PreInvoiceHeader]").Tables(0).Rows.Count)
        End With
        ' The run is read twice, once for its number and once for its Invoiced flag, shown as 1.
        Assert.Equal("IR000001|1", DBStructure.clsInvoiceRun.GetFMS_InvoiceRun(lRunID, gtypConnection).RunNo & "|" & CInt(DBStructure.clsInvoiceRun.GetFMS_InvoiceRun(lRunID, gtypConnection).Invoiced))

        ' A second run after the auto update is set (and its cached value reset, as the preferences
        ' screen does): its invoice is also posted to the debtor.
        With gtypConnection.dbcConnector
            ' The AUTO_UPDATE preference points at the Yes code of the YESNO param.
            Assert.True(.ExecSQL("INSERT INTO [ClientPreferences] ([FieldName], [DefaultID]) SELECT 'AUTO_UPDATE', [ID] FROM [Param] WHERE [Param] = 'YESNO' AND [Code] = 'Yes'"))
            ' ResetPref follows the direct insert, in the way the test comment above gives, so the
            ' value just stored is the one used next.
            Assert.True(DBStructure.clsClientPreferences.ResetPref(gtypConnection, "AUTO_UPDATE"))
            ' typRun is inserted again and gets a new run whose ID is read from Identity.
            Assert.True(DBStructure.clsInvoiceRun.InsertFMS_InvoiceRun(typRun, gtypConnection, "(" & DBStructure.clsCommonFunctions.GenerateNumber(DBStructure.clsAutoNumber.InvoiceRun, gtypConnection) & ")"), gchlHandler.GetMessageHistory())
            lRunID = .Identity
            Assert.True(.ExecSQL("INSERT INTO [FMS_PreInvoiceHeader] ([InvoiceRunID], [CustID], [CustCode], [CustName], [Type_InvCred], [SubTotal], [TotalTax], [TotalAmount]) VALUES (@RunID, @DebtorID, 'C300', 'Inland Storage', @TypeID, 20, 2, 22)",
                                 New Hashtable From {{"@RunID", lRunID}, {"@DebtorID", lDebtorID}, {"@TypeID", DBStructure.clsParamVar.GetID(gtypConnection, "INVOICE_RECORD_TYPE", eInvoiceRecordType.Invoice)}}))
            lstInfo = New List(Of cls_InvoiceInfo) From {New cls_InvoiceInfo With {.ID = gtypConnection.dbcConnector.Identity}}
            Assert.True(.ExecSQL("INSERT INTO [FMS_PreInvoiceLines] ([PreInvoiceHeaderID], [LineID], [Qty], [Amount], [Notes]) VALUES (@HeaderID, 1, 1, 22, 'Freight')", New Hashtable From {{"@HeaderID", lstInfo(0).ID}}))
        End With
        Assert.True(DBStructure.clsInvoice.CreateInvoice(lRunID, #12/20/2026#, lstInfo.ToArray, New ProgressBar, New Label, gtypConnection), gchlHandler.GetMessageHistory())
        ' Invoice numbers continue across runs, so this one is 00000003, and its update flag is
        ' already 1.
        Assert.Equal({"00000003|1"}, ReadLines("SELECT [InvoiceNo], [InvoiceUpdated] FROM [FMS_InvoiceHeader] WHERE [InvoiceRunID] = @RunID", , New Hashtable From {{"@RunID", lRunID}}))
        ' The debtor's balance holds only this run's 22. The first run's 55 and 110 were made
        ' while AUTO_UPDATE was not set and are not in it.
        Assert.Equal(22D, CDec(Scalar("SELECT [CurrentBalance] FROM [Debtor] WHERE [ID] = @ID", New Hashtable From {{"@ID", lDebtorID}})))
    End Sub

    ''' <summary>
    ''' One service charge ready for invoice is consolidated into an empty pre-invoice header, whose
    ''' totals must take on the charge's figures.
    ''' </summary>
    <Fact>
    Public Sub ServiceCharge_AddedToAConsolidatedPreInvoice_AddsItsSubTotalTaxAndTotalToTheHeader()
        StartWithNewDatabase("FinancePreInvoiceTest")
        ' Initialise is called first so that the ready-for-invoice status ID read in the next
        ' statement is loaded.
        DBStructure.clsWMS_Variables.Initialise(gtypConnection)
        ' A charge ready for invoice of 100 plus 10 tax, its lines of 40 and 60.
        Dim lChargeID As Long = Insert("INSERT INTO [WMS_ServiceCharge] ([ServiceChargeNo], [StatusID], [SubTotal], [Tax], [ChargeTotal]) VALUES ('SC1', @Status, 100, 10, 110)",
                                       New Hashtable From {{"@Status", DBStructure.clsWMS_Variables._lServChargeFinStatusID_ReadyForInvoice}})
        ' The two line totals, 40 + 60 = 100, add up to the charge's SubTotal.
        For Each dTotal As Double In {40, 60}
            Insert("INSERT INTO [WMS_ServiceChargeLine] ([ServiceChargeID], [LineTotal]) VALUES (@ChargeID, @Total)", New Hashtable From {{"@ChargeID", lChargeID}, {"@Total", dTotal}})
        Next

        Dim typInvoice As New cls_FMS_PreInvoiceHeader
        Dim dtvCharges As DataView = gtypConnection.dbcConnector.GetDataView("SELECT [ID] FROM [WMS_ServiceCharge]")
        ' dtvCharges lists every service charge, here just SC1.
        Assert.True(DBStructure.clsPreInvoice_ServiceCharge.SetPreInvoice_Consolidated(Nothing, typInvoice, dtvCharges, 0, gtypConnection), gchlHandler.GetMessageHistory())
        ' The header starts empty, so after one charge it holds exactly 100, 10 and 110.
        Assert.Equal({100D, 10D, 110D}, {CDec(typInvoice.SubTotal), CDec(typInvoice.TotalTax), CDec(typInvoice.TotalAmount)})
    End Sub

    ''' <summary>
    ''' A creditor invoice is entered with an automatic number and then posted through
    ''' clsCreditorInvoiceUpdate, which checks its variables first.
    ''' </summary>
    <Fact>
    Public Sub CreditorInvoice_IsEnteredWithItsNumber_AndPostedToTheCreditor()
        StartWithNewDatabase("FinanceCreditorInvoiceTest")
        Dim lCreditorID As Long = AddCreditor("S100", "Fuel Supplies")
        ' G11 is the BAS category the invoice is tagged with. The check at the end expects it on
        ' the BAS detail.
        Dim lG11ID As Long = DBStructure.clsBASCategory.GetBASCategoryID(eBASCategories.G11, gtypConnection)
        ' The quarter from October to December 2026 covers the invoice date of 8 December and
        ' becomes BAS period 1.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_BAS_Calendar] ([PeriodStartDate], [PeriodEndDate]) VALUES (@Start, @End)", New Hashtable From {{"@Start", #10/1/2026#}, {"@End", #12/31/2026#}}))

        ' The two distributions add up to the gross: 200 net to GL account 2 and 20 GST to account
        ' 1, 220 in all.
        Dim typInvoice As New cls_FMS_CreditorInvoice With {
            ._AutoInvoiceNo = True, .AdjustNoteFlag = eCreditorInvoiceRecType.Invoice, .CreditorID = lCreditorID, .InvoiceRef = "F-7781", .InvoiceDate = #12/8/2026#,
            .NettAmount = 200D, .TaxAmount = 20D, .GrossAmount = 220D, .BasCategoryID = lG11ID,
            .InvoiceDistributions = {New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 2, .GL_LocationID = 1, .Amount = 200D, .Description = "Diesel"},
                                     New cls_FMS_CreditorInvoiceDist With {.GL_AccountID = 1, .GL_LocationID = 1, .Amount = 20D, .Description = "GST"}}}
        Assert.True(DBStructure.clsCreditorInvoice.InsertFMS_CreditorInvoice(typInvoice, gtypConnection), gchlHandler.GetMessageHistory())
        ' _AutoInvoiceNo makes the insert assign the first CI number, with eight zero-padded
        ' digits.
        Assert.Equal("CI00000001", DBStructure.clsCreditorInvoice.GetFMS_CreditorInvoice(typInvoice.ID, gtypConnection).InvoiceNo)
        Assert.Equal("Fuel Supplies", DBStructure.clsCreditor.GetCreditor(lCreditorID, gtypConnection).Name)
        ' The insert must leave the message history empty, not just succeed.
        Assert.Equal("", gchlHandler.GetMessageHistory())

        Dim typVariables As New DBStructure.clsCreditorInvoiceUpdate_Variables(gtypConnection)
        ' The variables are built from the connection and checked before UpdateInvoice uses them.
        ' The last test shows what a refusal at this step looks like.
        Assert.True(DBStructure.clsCreditorInvoiceUpdate.ValidateVariables(typVariables, gtypConnection), gchlHandler.GetMessageHistory())
        Assert.True(New DBStructure.clsCreditorInvoiceUpdate(gtypConnection).UpdateInvoice(typVariables, typInvoice.ID, False, gtypConnection, New ProgressBar, True), gchlHandler.GetMessageHistory())
        With gtypConnection.dbcConnector
            ' The creditor's balance rises by the full gross of 220.
            Assert.Equal(220D, CDec(Scalar("SELECT [CurrentBalance] FROM [Creditor] WHERE [ID] = @ID", New Hashtable From {{"@ID", lCreditorID}})))
            ' A single BAS detail row holds period 1, G11 and the net and GST split of 200 and 20.
            Assert.Equal("1|" & lG11ID & "|200|20", String.Join("|", .GetDataSet("SELECT [BASPeriodID], [BASCategoryID], [NetAmount], [GSTAmount] FROM [FMS_BAS_Detail]").Tables(0).Rows.Cast(Of DataRow).Single().ItemArray.Select(Function(o) CDec(o))))
        End With
    End Sub

    ''' <summary>
    ''' Two unallocated cash receipts are saved for one debtor, the second under de-DE, and each
    ''' lowers the debtor's balance.
    ''' </summary>
    <Fact>
    Public Sub CashReceipt_IsEnteredWithItsNumberAndLine_AndLowersTheDebtorsBalance_AlsoUnderACommaDecimalCulture()
        StartWithNewDatabase("FinanceCashReceiptTest")
        Dim lDebtorID As Long = AddDebtor("C400", "Bayside Imports")

        Dim typReceipt As New cls_FMS_CashReceiptsHeader With {.CustomerID = lDebtorID, .ReceiptDate = #12/14/2026#, .TotalAmount = 110D, .PaymentReference = "EFT 5521",
            .Details = {New cls_FMS_CashReceiptsLines With {.DocRefTypeID = DBStructure.clsParamVar.GetID(gtypConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.UnAllocatedCash), .AmountPaid = 110D}}}
        ' GetSQL_InsertCashReceipt only builds the statements, and CompleteTransaction runs them.
        Assert.True(DBStructure.clsCommonFunctions.CompleteTransaction(gtypConnection, DBStructure.clsCashReceipt.GetSQL_InsertCashReceipt(typReceipt, True, 2, gtypConnection, False)), gchlHandler.GetMessageHistory())

        ' The first receipt in a new database has ID 1, read back with its lines.
        typReceipt = DBStructure.clsCashReceipt.GetCashReceiptDetail(1, gtypConnection)
        Assert.Equal("CR00000001|110|1", typReceipt.ReceiptNo & "|" & typReceipt.TotalAmount & "|" & typReceipt.Details.Length)
        ' From a balance of 0, a receipt of 110 leaves -110.
        Assert.Equal(-110D, CDec(Scalar("SELECT [CurrentBalance] FROM [Debtor] WHERE [ID] = @ID", New Hashtable From {{"@ID", lDebtorID}})))

        ' A receipt with cents entered under a comma-decimal culture: its amounts still go into the SQL with a point.
        typReceipt = New cls_FMS_CashReceiptsHeader With {.CustomerID = lDebtorID, .ReceiptDate = #12/14/2026#, .TotalAmount = 0.5D, .UnAllocatedCash = 0.5D, .PaymentReference = "EFT 5522",
            .Details = {New cls_FMS_CashReceiptsLines With {.DocRefTypeID = DBStructure.clsParamVar.GetID(gtypConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.UnAllocatedCash), .AmountPaid = 0.5D}}}
        Dim culSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(DBStructure.clsCommonFunctions.CompleteTransaction(gtypConnection, DBStructure.clsCashReceipt.GetSQL_InsertCashReceipt(typReceipt, True, 2, gtypConnection, False)), gchlHandler.GetMessageHistory())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culSaved
        End Try
        ' -110 - 0.5 = -110.5, which only works out if 0.5 reached the SQL as a number and not as
        ' "0,5".
        Assert.Equal(-110.5D, CDec(Scalar("SELECT [CurrentBalance] FROM [Debtor] WHERE [ID] = @ID", New Hashtable From {{"@ID", lDebtorID}})))
    End Sub

    ''' <summary>
    ''' A debtor journal of -25.5 is entered and posted entirely under de-DE.
    ''' </summary>
    <Fact>
    Public Sub DebtorJournal_IsEnteredAndPostedToTheDebtor_UnderACommaDecimalCulture()
        StartWithNewDatabase("FinanceDebtorJournalTest")
        Dim lDebtorID As Long = AddDebtor("C500", "Ridge Logistics")

        ' The header amount is negative and its one distribution carries the opposite sign, 25.5.
        Dim typJournal As New cls_FMS_DebtorJournal With {.DebtorID = lDebtorID, .JournalDate = #12/16/2026#, .Amount = -25.5, .Reference = "Damaged carton",
            .StatusID = DBStructure.clsJournalStatus.JournalStatusID(eJournalStatus.Entered, gtypConnection),
            .JournalDistributions = {New cls_FMS_DebtorJournalDist With {.GL_AccountID = 2, .GL_LocationID = 1, .Amount = 25.5}}}
        ' Entered and posted under a comma-decimal culture: the cents still go into the SQL with a point.
        Dim culSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Both the insert and the posting run under the comma-decimal culture, which the Finally
        ' restores.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(DBStructure.clsDebtorJournal.InsertFMS_DebtorJournal(typJournal, gtypConnection), gchlHandler.GetMessageHistory())
            Dim dtbJournals As New DataTable
            dtbJournals.Columns.Add("ID", GetType(Long))
            ' The posting reads the journals' IDs from a one-column table, as the invoice update
            ' does.
            dtbJournals.Rows.Add(typJournal.ID)
            Assert.True(DBStructure.clsDebtorJournalUpdate.GenerateJournalUpdate(dtbJournals, gtypConnection), gchlHandler.GetMessageHistory())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culSaved
        End Try

        typJournal = DBStructure.clsDebtorJournal.GetFMS_DebtorJournal(typJournal.ID, gtypConnection)
        ' DJ numbers are eight zero-padded digits. The date of 16 December gives period 2, and
        ' JournalUpdated 1 marks it posted.
        Assert.Equal("DJ00000001|2|1", typJournal.JournalNo & "|" & typJournal.GLPeriodID & "|" & typJournal.JournalUpdated)
        ' Posting also moves the status from Entered to Updated.
        Assert.Equal(DBStructure.clsJournalStatus.JournalStatusID(eJournalStatus.Updated, gtypConnection), typJournal.StatusID)
        With gtypConnection.dbcConnector
            Assert.Equal(-25.5D, CDec(Scalar("SELECT [CurrentBalance] FROM [Debtor] WHERE [ID] = @ID", New Hashtable From {{"@ID", lDebtorID}})))
            ' Exactly one debtor transaction is written, carrying the journal's signed amount.
            Assert.Equal(-25.5D, CDec(.GetDataSet("SELECT [TransactionAmount] FROM [FMS_DebtorTransaction]").Tables(0).Rows.Cast(Of DataRow).Single()(0)))
        End With
    End Sub

    ''' <summary>
    ''' A bank reconciliation is saved, saved again with fewer lines, refused twice for an empty
    ''' statement number, and saved with cents under de-DE.
    ''' </summary>
    <Fact>
    Public Sub BankReconciliation_IsSavedWithItsLines_ResavedWithNewOnes_AndRefusedWithoutItsStatementNo()
        StartWithNewDatabase("FinanceBankRecTest")
        ' The Initialised flag is cleared before Initialise, so the bank-rec values are loaded
        ' against this test's database.
        DBStructure.clsBankRecVariables.Initialised = False
        DBStructure.clsBankRecVariables.Initialise(gtypConnection)
        Dim lReceiptTypeID As Long = DBStructure.clsBankRecVariables.BankRecReferenceType_CashReceipt.ID

        ' The closing balance is the opening balance plus deposits: 1000 + 165 = 1165.
        Dim typBankRec As New cls_FMS_BankReconciliation With {.StatementNo = "ST-12", .StatementDate = #12/31/2026#, .OpeningDate = #12/1/2026#, .OpeningBalance = 1000, .ClosingBalance = 1165,
                                                              .BankAccountID = 1, .GLAccountID = 1, .BankDeposits = 165, .StatusID = DBStructure.clsBankRecVariables.BankRecStatusID_Entered}
        ' Two detail lines, both of the cash-receipt reference type, pointing at references 1 and
        ' 2.
        Dim typLines = {New cls_FMS_BankReconciliation_Detail With {.ReferenceTypeID = lReceiptTypeID, .ReferenceID = 1, .StatementDate = #12/31/2026#},
                        New cls_FMS_BankReconciliation_Detail With {.ReferenceTypeID = lReceiptTypeID, .ReferenceID = 2, .StatementDate = #12/31/2026#}}
        Assert.True(DBStructure.clsBankReconciliation.SaveBankReconciliation(typBankRec, typLines, gtypConnection), gchlHandler.GetMessageHistory())
        Assert.NotEqual(0L, DBStructure.clsBankRecVariables.BankRecStatusID_Entered)
        typBankRec = DBStructure.clsFMS_BankReconciliation.GetFMS_BankReconciliation(typBankRec.ID, gtypConnection)
        ' The first reconciliation number is BR with eight zero-padded digits, and the statement
        ' number and closing balance are stored as given.
        Assert.Equal("BR00000001|ST-12|1165", typBankRec.ReconciliationNo & "|" & typBankRec.StatementNo & "|" & typBankRec.ClosingBalance)
        Assert.Equal({"1|1", "1|2"}, ReadLines("SELECT [BankReconciliationID], [ReferenceID] FROM [FMS_BankReconciliation_Detail] ORDER BY [ID]"))

        ' Saved again with one line: its lines are replaced, its number stays.
        typBankRec.ClosingBalance = 1055
        ' The same header, now with its ID, is saved with just the line for reference 2 and a
        ' closing balance of 1055.
        Assert.True(DBStructure.clsBankReconciliation.SaveBankReconciliation(typBankRec, {typLines(1)}, gtypConnection), gchlHandler.GetMessageHistory())
        ' Only reference 2 is left: the old lines were replaced, not added to.
        Assert.Equal({"1|2"}, ReadLines("SELECT [BankReconciliationID], [ReferenceID] FROM [FMS_BankReconciliation_Detail] ORDER BY [ID]"))
        Assert.Equal("BR00000001|1055", ReadLines("SELECT [ReconciliationNo], [ClosingBalance] FROM [FMS_BankReconciliation]").Single())

        ' One without its statement number is refused with that one message, its lines with it.
        Assert.False(DBStructure.clsBankReconciliation.SaveBankReconciliation(New cls_FMS_BankReconciliation With {.StatementDate = #12/31/2026#, .BankAccountID = 1}, {typLines(0)}, gtypConnection))
        ' The message is the only text in the history, named after the insert builder. Trim drops
        ' any whitespace around it.
        Assert.Equal("GetSQL_Insert_FMS_BankReconciliation: [StatementNo] cannot be empty.", gchlHandler.GetMessageHistory().Trim)
        ' The line passed with the refused header was not written either.
        Assert.Equal({"1|2"}, ReadLines("SELECT [BankReconciliationID], [ReferenceID] FROM [FMS_BankReconciliation_Detail] ORDER BY [ID]"))

        ' Saved again with its statement number cleared: refused with that one message, the reconciliation and its lines as they were.
        typBankRec.StatementNo = ""
        typBankRec.ClosingBalance = 1200
        ' The existing header, with its statement number cleared, goes through the update path
        ' instead.
        Assert.False(DBStructure.clsBankReconciliation.SaveBankReconciliation(typBankRec, {typLines(0)}, gtypConnection))
        Assert.Equal("GetSQL_Update_FMS_BankReconciliation: [StatementNo] cannot be empty.", gchlHandler.GetMessageHistory().Trim)
        Assert.Equal({"1|2"}, ReadLines("SELECT [BankReconciliationID], [ReferenceID] FROM [FMS_BankReconciliation_Detail] ORDER BY [ID]"))
        ' The stored row keeps ST-12 and 1055, so the 1200 in the refused save never reached it.
        Assert.Equal("ST-12|1055", ReadLines("SELECT [StatementNo], [ClosingBalance] FROM [FMS_BankReconciliation]").Single())

        ' One with cents, entered and saved again under a comma-decimal culture: its amounts still go into the SQL with a point.
        Dim typCents As New cls_FMS_BankReconciliation With {.StatementNo = "ST-13", .StatementDate = #1/31/2027#, .OpeningDate = #1/1/2027#, .OpeningBalance = 1055.5, .ClosingBalance = 1100.25,
                                                             .BankAccountID = 1, .GLAccountID = 1, .BankDeposits = 44.75, .StatusID = DBStructure.clsBankRecVariables.BankRecStatusID_Entered}
        Dim culSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' An empty line array is allowed. The header is saved with no detail lines.
            Assert.True(DBStructure.clsBankReconciliation.SaveBankReconciliation(typCents, {}, gtypConnection), gchlHandler.GetMessageHistory())
            typCents.ClosingBalance = 1090.75
            ' The second save updates the same row, with the closing balance changed to 1090.75.
            Assert.True(DBStructure.clsBankReconciliation.SaveBankReconciliation(typCents, {}, gtypConnection), gchlHandler.GetMessageHistory())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culSaved
        End Try
        ' The separator is passed explicitly here. The row must hold the cents of the first save
        ' and the changed closing balance.
        Assert.Equal("ST-13|1055.5|1090.75|44.75", ReadLines("SELECT [StatementNo], [OpeningBalance], [ClosingBalance], [BankDeposits] FROM [FMS_BankReconciliation] WHERE [ID] = @ID", "|", New Hashtable From {{"@ID", typCents.ID}}).Single())
    End Sub

    ''' <summary>
    ''' A budget CSV for two accounts is imported into the monthly budgets. A revised file is then
    ''' imported over it.
    ''' </summary>
    <Fact>
    Public Sub BudgetImport_OfTwoLines_SetsTheMonthlyBudgetsAndTheYearsBudgets()
        StartWithNewDatabase("FinanceBudgetImportTest")
        With gtypConnection.dbcConnector
            ' Inserted in this order, 6100 and 6200 become GL accounts 1 and 2, and HO becomes
            ' location 1.
            For Each sAccountNo As String In {"6100", "6200"}
                Assert.True(.ExecSQL("INSERT INTO [FMS_GL_Account] ([GL_AccountNo]) VALUES (@No)", New Hashtable From {{"@No", sAccountNo}}))
            Next
            Assert.True(.ExecSQL("INSERT INTO [FMS_GL_Location] ([Code], [Description]) VALUES ('HO', 'Head office')"))
        End With
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "Budget FY27.csv")
        ' The month headers "Nov 26" and "Dec 26" are in the same "MMM yy" form as the period
        ' short names added in StartWithNewDatabase. The location is given by its description.
        File.WriteAllLines(sFile, {"Location,GL Account,Nov 26,Dec 26", "Head office,6100,1500,1750.5", "Head office,6200,300,320"})

        ' Each import takes three steps in order, load, process and save, and the object is
        ' disposed at the end of the Using.
        Using clsBudgetImport As New DBStructure.clsImport(enumImportGenDestinationType.budgetImport, gtypConnection)
            Assert.True(clsBudgetImport.LoadInputFile(sFile), gchlHandler.GetMessageHistory())
            Assert.True(clsBudgetImport.ProcessImportedTable(New LANTAVIAGrid.XtraDBGridView), gchlHandler.GetMessageHistory())
            Assert.True(clsBudgetImport.SaveImportedTable(False), gchlHandler.GetMessageHistory())
        End Using
        ' Each value lands on its own period and account: 1500 and 1750.5 for account 1 in periods
        ' 1 and 2, and 300 and 320 for account 2.
        Assert.Equal({"1|1|1500", "2|1|1750.5", "1|2|300", "2|2|320"}, ReadLines("SELECT [GLPeriodID], [GLAccountID], [BudgetAmount] FROM [FMS_GL_MonthlyMovement] ORDER BY [GLAccountID], [GLPeriodID]"))
        ' One budget row per account is recorded for year 1 at location 1.
        Assert.Equal({"1|1|1", "1|2|1"}, ReadLines("SELECT [GLYearID], [GLAccountID], [GLLocationID] FROM [FMS_GL_Budget] ORDER BY [GLAccountID]"))

        ' A revised file as a spreadsheet saves it: the account cell with its thousands separator, an empty row between the lines.
        File.WriteAllLines(sFile, {"Location,GL Account,Nov 26,Dec 26", "Head office,""6,100"",1600,1800.5", ",,,", "Head office,6200,400,420"})
        Using clsBudgetImport As New DBStructure.clsImport(enumImportGenDestinationType.budgetImport, gtypConnection)
            Assert.True(clsBudgetImport.LoadInputFile(sFile), gchlHandler.GetMessageHistory())
            Assert.True(clsBudgetImport.ProcessImportedTable(New LANTAVIAGrid.XtraDBGridView), gchlHandler.GetMessageHistory())
            Assert.True(clsBudgetImport.SaveImportedTable(False), gchlHandler.GetMessageHistory())
        End Using
        ' The new figures replace the old ones (1600, not 1500 + 1600), and "6,100" still lands on
        ' account 1.
        Assert.Equal({"1|1|1600", "2|1|1800.5", "1|2|400", "2|2|420"}, ReadLines("SELECT [GLPeriodID], [GLAccountID], [BudgetAmount] FROM [FMS_GL_MonthlyMovement] ORDER BY [GLAccountID], [GLPeriodID]"))
    End Sub

    ''' <summary>
    ''' A fuel transaction file with one good row and one whose date cell is shorter is processed.
    ''' The import is then refused for saving.
    ''' </summary>
    <Fact>
    Public Sub FuelTransactionImport_CountsARowWithAnUnreadableDateAsAProblem_AndTheFileCannotBeSaved()
        StartWithNewDatabase("FinanceFuelImportTest")
        ' An active fleet status is added and the vehicle ABC123 linked to it, so the registration
        ' in the file matches a fleet entry.
        Dim lStatusID As Long = Insert("INSERT INTO [Param] ([Param], [Code], [NumField1], [FlagField1]) VALUES ('FLEET_STATUS', 'ACTIVE', 1, 0)")
        Insert("INSERT INTO [Fleet] ([FleetStatusID], [FleetNo], [RegistrationNo], [GL_Location], [GL_CostCentreID], [GL_AccountID]) VALUES (@StatusID, 'T1', 'ABC123', 1, 1, 1)",
               New Hashtable From {{"@StatusID", lStatusID}})
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "Fuel March.csv")
        ' In the first row, 100 litres at 189.9 cents per litre gives 189.90 dollars, and its GST
        ' is 189.9 / 11 = 17.26. The second row's date cell has four digits where the first has
        ' six.
        File.WriteAllLines(sFile, {"Vehicle Registration,Transaction Date,Transaction Time,Product Code,Odometer,CPL Price,Litres,Amount $ Incl. GST,Product GST,Site Name,Transaction Fee Incl. GST",
                                   "ABC123,240315,930,D,120500,189.9,100,189.9,17.26,Depot,0.5",
                                   "ABC123,2403,1015,D,120700,189.9,50,94.95,8.63,Depot,0.5"})

        Using clsFuelImport As New DBStructure.clsImport(enumImportGenDestinationType.FuelTransaction, gtypConnection)
            Assert.True(clsFuelImport.LoadInputFile(sFile), gchlHandler.GetMessageHistory())
            ' Processing returns False, yet it still counts the rows that follow.
            Assert.False(clsFuelImport.ProcessImportedTable(New LANTAVIAGrid.XtraDBGridView))
            Assert.Equal(1L, clsFuelImport.ImportValidRows)
            Assert.Equal(1L, clsFuelImport.ImportSkippedRows)
            ' With a skipped row present, the file cannot be saved.
            Assert.False(clsFuelImport.CanSave)
        End Using
    End Sub

    ''' <summary>
    ''' A failed query's error is checked to clear after a later good query. A later run that rolls
    ''' back for its own reason must not report it.
    ''' </summary>
    <Fact>
    Public Sub AnErrorIsReportedOnce_ForTheCallThatMadeIt_NotByALaterRunRolledBackForItsOwnReason()
        StartWithNewDatabase("FinanceErrorOnceTest")
        With gtypConnection.dbcConnector
            ' FMS_InvoiceLine is not a table (the real one is FMS_InvoiceLines), so GetDataSet
            ' returns Nothing and keeps the error.
            Assert.Null(.GetDataSet("SELECT [ID] FROM [FMS_InvoiceLine]"))
            Assert.Contains("FMS_InvoiceLine", .GetErrorException.Message)
            Assert.NotNull(.GetDataSet("SELECT [ID] FROM [FMS_InvoiceLines]"))
            ' The successful query just before clears the stored error.
            Assert.Null(.GetErrorException)
            ' The bad query runs again, so an error is pending when CreateInvoice runs.
            Assert.Null(.GetDataSet("SELECT [ID] FROM [FMS_InvoiceLine]"))
        End With

        ' An invoice run whose pre-invoice has no debtor rolls back with no error of its own, so
        ' the failed query above is not reported for it.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [FMS_PreInvoiceHeader] ([CustID]) VALUES (0)"))
        ' The pre-invoice's CustID of 0 matches no debtor, so the run fails and returns False.
        Assert.False(DBStructure.clsInvoice.CreateInvoice(1, #12/20/2026#, {New cls_InvoiceInfo With {.ID = 1}}, New ProgressBar, New Label, gtypConnection))
        ' The pending error of the bad query must not appear among the messages reported for the
        ' run.
        Assert.DoesNotContain("FMS_InvoiceLine", gchlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' With G18's ID zeroed, ValidateVariables refuses and explains the BAS set-up in words.
    ''' </summary>
    <Fact>
    Public Sub CreditorInvoiceUpdate_WithoutTheBASSetUp_TellsTheUserInWords()
        StartWithNewDatabase("FinanceBASNotSetUpTest")
        Dim typVariables As New DBStructure.clsCreditorInvoiceUpdate_Variables(gtypConnection)
        ' Zeroing one ID after construction is enough to fail the check.
        typVariables.lG18_ID = 0
        Assert.False(DBStructure.clsCreditorInvoiceUpdate.ValidateVariables(typVariables, gtypConnection))
        Assert.Contains("the BAS document types and the BAS categories G14 and G18 are not set up", gchlHandler.GetMessageHistory())
    End Sub

    ''' <summary>A creditor on 30-day trading terms, as a user enters one.</summary>
    Private Shared Function AddCreditor(ByVal sCode As String, ByVal sName As String) As Long
        ' Each call adds its own TRADING_TERMS row, so two calls in one test leave two '30D'
        ' params and each creditor points at its own.
        With gtypConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRADING_TERMS', '30D', '30 days', 30)"))
            ' Read right after the param insert, before the creditor insert replaces Identity.
            Dim lTermsID As Long = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Creditor] ([Code], [Name], [TermsID]) VALUES (@Code, @Name, @TermsID)", New Hashtable From {{"@Code", sCode}, {"@Name", sName}, {"@TermsID", lTermsID}}))
            ' Identity now belongs to the creditor row, and its ID is returned.
            Return .Identity
        End With
    End Function

    ''' <summary>A debtor on 30-day trading terms, as a user enters one.</summary>
    Private Shared Function AddDebtor(ByVal sDebtorNo As String, ByVal sName As String) As Long
        ' Each call adds its own 30-day TRADING_TERMS param, so two calls leave two such params
        ' and each debtor points at its own.
        With gtypConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRADING_TERMS', '30D', '30 days', 30)"))
            Dim lTermsID As Long = .Identity
            Assert.True(.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [TermsID]) VALUES (@No, @Name, @TermsID)", New Hashtable From {{"@No", sDebtorNo}, {"@Name", sName}, {"@TermsID", lTermsID}}))
            ' The debtor row's ID is returned. Nothing else is inserted between it and this read.
            Return .Identity
        End With
    End Function

    ''' <summary>
    ''' Starts the client on a new database of its own, with the GL year July 2026 to June 2027, its
    ''' periods November and December 2026 (IDs 1 and 2) and GST at 10% as the default tax.
    ''' </summary>
    Private Shared Sub StartWithNewDatabase(ByVal sDatabaseName As String)
        ' The client is started through TestDatabase first. Every insert below needs its
        ' connection.
        TestDatabase.StartWithNewDatabase(sDatabaseName)

        With gtypConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [FMS_GL_Year] ([Code], [StartDate], [EndDate]) VALUES ('FY27', @Start, @End)",
                                 New Hashtable From {{"@Start", #7/1/2026#}, {"@End", #6/30/2027#}}))
            ' Inserted in this order, November gets ID 1 and December ID 2, the period IDs the
            ' tests use.
            For Each dtStart As Date In {#11/1/2026#, #12/1/2026#}
                ' GLPeriod counts from July: 11 - 6 = 5 and 12 - 6 = 6. The end date is the day
                ' before the next month's first: 30 November and 31 December.
                Assert.True(.ExecSQL("INSERT INTO [FMS_GL_Calendar] ([YearID], [GLPeriod], [PeriodName], [PeriodShortName], [PeriodStartDate], [PeriodEndDate]) VALUES (1, @Period, @Name, @ShortName, @Start, @End)",
                                     New Hashtable From {{"@Period", CStr(dtStart.Month - 6)}, {"@Name", MonthName(dtStart.Month)}, {"@ShortName", dtStart.ToString("MMM yy")}, {"@Start", dtStart}, {"@End", dtStart.AddMonths(1).AddDays(-1)}}))
            Next
            ' The tax: GST at 10%, and the company's default BAS tax pointing at it.
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TAX', 'GST', 'Goods and services tax', 10)"))
            ' Identity here is the TAX param just inserted. BAS_DEFAULT_TAX stores that ID in
            ' NumField1 with FlagField1 set.
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [FlagField1]) VALUES ('BAS_DEFAULT_TAX', 'BAS_GST', 'Default tax', @TaxID, 1)", New Hashtable From {{"@TaxID", .Identity}}))
        End With
    End Sub

    ''' <summary>
    ''' A debtor journal's line with a foreign amount is loaded through the distribution view and
    ''' saved back untouched, and must keep that amount.
    ''' </summary>
    <Fact>
    Public Sub DebtorJournal_LinesLoadedAndSavedBackUnchanged_KeepTheirForeignAmount()
        StartWithNewDatabase("FinanceDebtorJournalDistTest")
        ' The line's foreign amount (80) differs from its amount (100), so a lost or overwritten
        ' value shows.
        Dim typJournal As New cls_FMS_DebtorJournal With {.DebtorID = AddDebtor("C600", "Bay Freight"), .JournalDate = #12/16/2026#, .Amount = -100, .Reference = "Refund",
            .StatusID = DBStructure.clsJournalStatus.JournalStatusID(eJournalStatus.Entered, gtypConnection),
            .JournalDistributions = {New cls_FMS_DebtorJournalDist With {.GL_AccountID = 2, .GL_LocationID = 1, .Amount = 100, .ForeignAmount = 80}}}
        Assert.True(DBStructure.clsDebtorJournal.InsertFMS_DebtorJournal(typJournal, gtypConnection), gchlHandler.GetMessageHistory())

        ' The journal's lines loaded through the distribution view and saved again untouched.
        DBStructure.clsDebtorJournalDistribution.PopulateDistributions(typJournal, DBStructure.clsDebtorJournalDistribution.GetGLDistributions(typJournal, False, Nothing, gtypConnection), gtypConnection)
        Assert.True(DBStructure.clsDebtorJournal.UpdateFMS_DebtorJournal(typJournal, gtypConnection), gchlHandler.GetMessageHistory())
        ' Exactly one line is left with both amounts as entered, so the update neither duplicated
        ' it nor cleared ForeignAmount.
        Assert.Equal({"100|80"}, ReadLines("SELECT [Amount], [ForeignAmount] FROM [FMS_DebtorJournalDist]"))
    End Sub

End Class
