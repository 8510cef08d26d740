Imports Client
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Finance (job 26): general journals saved and posted to the GL's monthly and yearly movements.
''' </summary>
Public Class FinanceJobTests

    <Fact>
    Public Sub PostJournal_MovesTheGLOnce_LeavesAnUnbalancedJournalUnposted_AndReverseBacksItOut()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        For Each sFile As String In {".sqlite", ".sqlite-wal", ".sqlite-shm"}
            File.Delete(Path.Combine(Environment.CurrentDirectory, "FinanceJobTest" & sFile))
        Next
        Dim typServerInfo As New IniFile.cls_ServerInfo
        typServerInfo.Databases.Add(New IniFile.cls_Database With {.ClientIPAddress = "127.0.0.1", .DatabaseName = "FinanceJobTest"})
        Assert.True(New IniFile.Processor(New CentralHandlerLibrary.Handler("Test", True, 0, False, "", "")).WriteIniFile(typServerInfo))
        Assert.True(Mod_Start.Initialise())
        gchlHandler.SuppressMessages = True

        ' The GL set-up a user enters first: a year with one period, two accounts, a location.
        With gtypConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [FMS_GL_Year] ([Code], [StartDate], [EndDate]) VALUES ('FY27', @Start, @End)",
                                 New Hashtable From {{"@Start", #7/1/2026#}, {"@End", #6/30/2027#}}))
            Assert.True(.ExecSQL("INSERT INTO [FMS_GL_Calendar] ([YearID], [GLPeriod], [PeriodName], [PeriodStartDate], [PeriodEndDate]) VALUES (1, '06', 'December', @Start, @End)",
                                 New Hashtable From {{"@Start", #12/1/2026#}, {"@End", #12/31/2026#}}))
            For Each sAccountNo As String In {"1000", "4000"}
                Assert.True(.ExecSQL("INSERT INTO [FMS_GL_Account] ([GL_AccountNo]) VALUES (@No)", New Hashtable From {{"@No", sAccountNo}}))
            Next
            Assert.True(.ExecSQL("INSERT INTO [FMS_GL_Location] ([Code], [Description]) VALUES ('HO', 'Head office')"))
        End With

        Dim lApprovedID As Long = DBStructure.clsParamVar.GetID(gtypConnection, "JOURNAL_REVIEW_PROCESS_STATUS", eJournalReviewProcessStatus.Approved)
        Dim dtbJournals As New DataTable
        dtbJournals.Columns.Add("ID", GetType(Long))
        dtbJournals.Columns.Add("JournalNo", GetType(String))
        For Each nAmounts As Decimal() In {New Decimal() {250.4D, -250.4D}, New Decimal() {50D, -40D}}
            Dim typJournal As New cls_FMS_JournalHeader With {
                .JournalNo = "GJ" & (dtbJournals.Rows.Count + 1), .JournalDescription = "Month end accrual", .GL_PeriodID = 1,
                .JournalTypeID = DBStructure.clsParamVar.GetID(gtypConnection, "JOURNAL_TYPE", eJournalType.GeneralJournal),
                .ReviewProcessStatusID = lApprovedID, .Amount = nAmounts(0),
                .JournalDetail = {New cls_FMS_JournalDetail With {.GL_AccountID = 1, .GL_LocationID = 1, .Amount = nAmounts(0)},
                                  New cls_FMS_JournalDetail With {.GL_AccountID = 2, .GL_LocationID = 1, .Amount = nAmounts(1)}}}
            Assert.True(DBStructure.clsJournalFunction.SaveJournal(typJournal, Nothing, False, enumFormOpeningMode.ADD, #12/15/2026#, 0, gtypConnection))
            dtbJournals.Rows.Add(typJournal.ID, typJournal.JournalNo)
        Next

        ' Posted twice: the second run finds GJ1 posted already and moves nothing.
        Assert.True(DBStructure.clsJournalPosting.PostJournal(dtbJournals, gtypConnection))
        Assert.Contains("GJ2 does not balance (total 10)", gchlHandler.GetMessageHistory())
        Assert.True(DBStructure.clsJournalPosting.PostJournal(dtbJournals, gtypConnection))

        With gtypConnection.dbcConnector
            Dim dtbMonthly As DataTable = .GetDataSet("SELECT [GLPeriodID], [GLAccountID], [GLLocationID], [MTDMovementAmount] FROM [FMS_GL_MonthlyMovement] ORDER BY [GLAccountID]").Tables(0)
            Assert.Equal({"1|1|1|250.4", "1|2|1|-250.4"}, dtbMonthly.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(o) CDec(o)))))
            Dim dtbYearly As DataTable = .GetDataSet("SELECT [GLYearID], [GLAccountID], [YTDMovementAmount] FROM [FMS_GL_YearlyMovement] ORDER BY [GLAccountID]").Tables(0)
            Assert.Equal({"1|1|250.4", "1|2|-250.4"}, dtbYearly.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(o) CDec(o)))))

            Dim dtbHeaders As DataTable = .GetDataSet("SELECT [JournalNo], [BatchNo], [ReviewProcessStatusID], [PostedDate] FROM [FMS_JournalHeader] ORDER BY [ID]").Tables(0)
            Assert.Equal("00000001", dtbHeaders.Rows(0)("BatchNo"))
            Assert.Equal(DBStructure.clsParamVar.GetID(gtypConnection, "JOURNAL_REVIEW_PROCESS_STATUS", eJournalReviewProcessStatus.Posted), CLng(dtbHeaders.Rows(0)("ReviewProcessStatusID")))
            Assert.False(IsDBNull(dtbHeaders.Rows(0)("PostedDate")))
            Assert.Equal(lApprovedID, CLng(dtbHeaders.Rows(1)("ReviewProcessStatusID")))
            Assert.True(IsDBNull(dtbHeaders.Rows(1)("PostedDate")))

            ' Reversed: the movements are backed out and GJ1 is open to posting again.
            dtbJournals.Rows.RemoveAt(1)
            Assert.True(DBStructure.clsJournalPosting.PostJournal(dtbJournals, gtypConnection, False, True))
            Assert.Equal({0D}, .GetDataSet("SELECT [MTDMovementAmount] FROM [FMS_GL_MonthlyMovement] UNION ALL SELECT [YTDMovementAmount] FROM [FMS_GL_YearlyMovement]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).Distinct())
            dtbHeaders = .GetDataSet("SELECT [BatchNo], [PostedDate] FROM [FMS_JournalHeader] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", dtbJournals.Rows(0)("ID")}}).Tables(0)
            Assert.Equal("", dtbHeaders.Rows(0)("BatchNo"))
            Assert.True(IsDBNull(dtbHeaders.Rows(0)("PostedDate")))
        End With
    End Sub

End Class
