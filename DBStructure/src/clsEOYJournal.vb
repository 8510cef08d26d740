' Builds and saves a year-end closing journal from a view of per-account year-to-date movements,
' and can later reset the year's status. GenerateJournal reads the year from the first row and
' gets a header for the calendar period ending on the year's end date from GetJournalHeader. It
' builds one reversing line per row with GetDistributionLine and a balancing line with
' GetRetainedDistribution. It then inserts the header, the lines, the journal details and a year
' status update inside one transaction, returning 0 if any step fails. CancelJournal issues only
' the year status update for the year of a journal's period.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Public Class clsEOYJournal
    ''' <summary>
    ''' Generates an EOY journal.
    ''' </summary>
    ''' <param name="dtvView">The view containing the data that will be used to generate the EOY journal.</param>
    ''' <param name="lRetainedID">The Retained Earnings account. The difference between the sum of all the other 
    ''' amounts will balance the new journal to zero.</param>
    ''' <param name="lLocationID">The Retained Earnings account's location. The difference between the sum of 
    ''' all the other amounts will balance the new journal to zero.</param>
    ''' <param name="typConnection">Active connection to the DB.</param>
    ''' <returns>Journal ID if new journal were generated, otherwise 0.</returns>
    Public Shared Function GenerateJournal(dtvView As DataView, lRetainedID As Long, lLocationID As Long, typConnection As IConnectionVars) As Long
        Try
            Dim strSql As String = ""
            Dim e As Boolean = False
            Dim lJournalID As Long
            Dim lDocTypeID As Long = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.TaxSimpleType, 2, SearchParam_SortByTypes.SortByNumber)
            Dim lGLStatusOpen As Long = typConnection.prmParameters.GetParamID("GL_PERIOD_STATUS", SearchParam_Types.TaxSimpleType, 2, SearchParam_SortByTypes.SortByNumber)
            Dim i As Integer
            Dim typJournal As cls_FMS_JournalHeader
            Dim decTotal As Decimal
            Dim decPositiveTotal As Decimal
            Dim typDistribution As cls_FMS_DistributionDetail
            Dim typRetainedDistribution As cls_FMS_DistributionDetail
            Dim lGLYearID As Long
            ' An empty but non-null view makes the next line throw, which the Catch turns into a
            ' return of 0.
            If dtvView Is Nothing Then Return 0
            lGLYearID = dtvView(0)("GLYearID")
            typJournal = GetJournalHeader(lGLYearID, typConnection)
            ' GetJournalHeader returns an unfilled header when the period, journal type or review
            ' status cannot be found, so this stops before any database work.
            If typJournal.ReviewProcessStatusID < 1 Then Return 0
            ' The upper bound is Count, giving Count+1 slots; rows fill 0..Count-1 and the last
            ' slot is kept for the retained earnings line (3 rows give indices 0..3, with 3 for
            ' retained).
            ReDim typJournal._DistributionDetail(dtvView.Count)
            For i = 0 To dtvView.Count - 1
                ' decTotal sums the raw movements while each line carries the negated amount, so
                ' the retained line of +decTotal brings the journal to zero; rows of 100 and -40
                ' give lines -100 and 40 plus retained 60.
                decTotal += dtvView(i)("YTDMovementAmount")
                typJournal._DistributionDetail(i) = GetDistributionLine(dtvView, i, typJournal, typConnection)
                ' Only positive amounts are summed, so the header amount is the debit side; in the
                ' example above it is 40 + 60 = 100.
                If typJournal._DistributionDetail(i).Amount > 0 Then decPositiveTotal += typJournal._DistributionDetail(i).Amount
            Next
            typRetainedDistribution = GetRetainedDistribution(decTotal, typJournal, lRetainedID, lLocationID, typConnection)
            typJournal._DistributionDetail(typJournal._DistributionDetail.Length - 1) = typRetainedDistribution
            If typRetainedDistribution.Amount > 0 Then decPositiveTotal += typRetainedDistribution.Amount
            typJournal.Amount = decPositiveTotal
            ' The transaction starts only after every line is built, so a failure while building
            ' writes nothing.
            typConnection.dbcConnector.BeginTransaction()
            'Insert the new journal header
            strSql = clsJournalHeader.GetSQL_Insert_FMS_JournalHeader(typJournal, True, typConnection) & vbNewLine & vbNewLine
            e = typConnection.dbcConnector.ExecTransaction(strSql)
            If e Then
                ' The identity from the header insert is stamped on every line as both its
                ' document reference and its journal header.
                lJournalID = typConnection.dbcConnector.Identity()
                'AddDistribution lines
                For i = 0 To typJournal._DistributionDetail.Length - 1
                    typJournal._DistributionDetail(i).DocumentTypeID = lDocTypeID
                    typJournal._DistributionDetail(i).DocumentRefID = lJournalID
                    typJournal._DistributionDetail(i).JournalHeaderID = lJournalID
                    strSql = clsDistributionDetailFunction.GetSQL_Insert_FMS_DistributionDetail(typJournal._DistributionDetail(i), typConnection) & vbNewLine
                    ' A blank statement is skipped and leaves e unchanged.
                    If strSql.Trim <> "" Then
                        e = typConnection.dbcConnector.ExecTransaction(strSql)
                        ' The first failed insert stops the loop, and the false e leads to the
                        ' rollback below.
                        If Not e Then Exit For
                    End If
                Next
            End If
            If e Then
                ' Journal details are derived from the distribution lines just inserted, so this
                ' must run after them.
                strSql = clsJournalDetail.GetSQL_SaveJournalDetailFromDistribution(lJournalID, typConnection) & vbNewLine & vbNewLine
                e = typConnection.dbcConnector.ExecTransaction(strSql)
            End If
            If e Then
                ' The year is set to the status fetched with value 2 at the top of the method.
                strSql = clsGL_Year.GetSQL_Update_YearStatus(lGLYearID, lGLStatusOpen, typConnection)
                e = typConnection.dbcConnector.ExecTransaction(strSql)
            End If
            ' A failed commit also falls through to the rollback and error report.
            If e Then e = typConnection.dbcConnector.CommitTransaction()
            If Not e Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' Zero tells the caller that nothing was saved.
                lJournalID = 0
            End If
            Return lJournalID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Negates the row's year-to-date movement so the line cancels it on the same account and
    ''' location. The date and period are copied from the header. If reading the row throws, the
    ''' error is logged and a partly filled line is still returned.
    ''' </summary>
    Private Shared Function GetDistributionLine(dtvView As DataView, iCounter As Integer, typJournal As cls_FMS_JournalHeader, typConnection As IConnectionVars) As cls_FMS_DistributionDetail
        Dim typDistribution As New cls_FMS_DistributionDetail
        Try
            typDistribution.Amount = dtvView(iCounter)("YTDMovementAmount") * (-1)
            typDistribution.GL_AccountID = dtvView(iCounter)("GLAccountID")
            typDistribution.GL_LocationID = dtvView(iCounter)("GLLocationID")
            typDistribution.DocumentDate = typJournal.JournalDate
            typDistribution.GL_PeriodID = typJournal.GL_PeriodID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typDistribution
    End Function
    ''' <summary>
    ''' Uses the summed movement without negation, which is what balances the negated row lines.
    ''' </summary>
    Private Shared Function GetRetainedDistribution(decTotal As Decimal, typJournal As cls_FMS_JournalHeader, lRetainedID As Long, lLocationID As Long, typConnection As IConnectionVars) As cls_FMS_DistributionDetail
        Dim typDistribution As New cls_FMS_DistributionDetail
        Try
            typDistribution.Amount = decTotal
            typDistribution.GL_AccountID = lRetainedID
            typDistribution.GL_LocationID = lLocationID
            typDistribution.DocumentDate = typJournal.JournalDate
            typDistribution.GL_PeriodID = typJournal.GL_PeriodID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typDistribution
    End Function
    ''' <summary>
    ''' Fills a header only when a calendar period, a journal type and a review status are all
    ''' found; otherwise it returns a new header whose ReviewProcessStatusID is left unset, which
    ''' GenerateJournal checks.
    ''' </summary>
    Private Shared Function GetJournalHeader(lGLYearID As Long, typConnection As IConnectionVars) As cls_FMS_JournalHeader
        Dim typJournalHeader As New cls_FMS_JournalHeader
        Try
            Dim typCalendar As cls_FMS_GL_Calendar
            Dim lJournalType As Long
            Dim lReviewProcessStatus As Long
            Dim dtStartDate As DateTime
            Dim dtPeriodDate As DateTime = clsGL_Year.GetFMS_GL_Year(lGLYearID, typConnection).EndDate

            ' The year's end date is given the time 23:59:59 because the calendar lookup compares
            ' PeriodEndDate for equality against this exact timestamp.
            dtStartDate = New DateTime(dtPeriodDate.Year, dtPeriodDate.Month, dtPeriodDate.Day, 23, 59, 59)

            typCalendar = clsGL_Calendar.GetFMS_GL_Calendar(" WHERE PeriodEndDate = " & typConnection.dbcConnector.Date2SQL(dtStartDate), typConnection)
            ' Without a matching period there is nothing to post to, so the bare header is
            ' returned.
            If typCalendar.ID < 1 Then Return typJournalHeader

            lJournalType = typConnection.prmParameters.GetParamID("JOURNAL_TYPE", SearchParam_Types.TaxSimpleType, 10, SearchParam_SortByTypes.SortByNumber)
            If lJournalType < 1 Then Return typJournalHeader
            lReviewProcessStatus = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", SearchParam_Types.TaxSimpleType, 1, SearchParam_SortByTypes.SortByNumber)
            If lReviewProcessStatus < 1 Then Return typJournalHeader

            typJournalHeader.Active = LANTAVIA.Enums.YesNoType.Yes
            typJournalHeader.CreatedByID = typConnection.chlHandler.UserID
            typJournalHeader.CreatedDate = Now
            ' The creating user is also recorded as approver, with the same timestamp.
            typJournalHeader.ApprovedByID = typConnection.chlHandler.UserID
            typJournalHeader.ApprovedDate = typJournalHeader.CreatedDate
            typJournalHeader.JournalDate = dtStartDate
            typJournalHeader.GL_PeriodID = typCalendar.ID
            ' The description is taken from the parameter entry of the chosen journal type.
            typJournalHeader.JournalDescription = typConnection.prmParameters.GetParamClass("JOURNAL_TYPE",  lJournalType).Description
            typJournalHeader.JournalTypeID = lJournalType
            typJournalHeader.ReviewProcessStatusID = lReviewProcessStatus
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typJournalHeader
    End Function
    ''' <summary>
    ''' Finds the year through the calendar row of the journal's period and sets it to the status
    ''' fetched with value 1, unlike value 2 used in GenerateJournal. Returns the result of
    ''' ExecTransaction, or False after logging an exception.
    ''' </summary>
    Public Shared Function CancelJournal(typJournal As cls_FMS_JournalHeader, typConnection As IConnectionVars) As Boolean
        Try
            Dim strSql As String = ""
            Dim lGLStatusOpen As Long = typConnection.prmParameters.GetParamID("GL_PERIOD_STATUS", SearchParam_Types.TaxSimpleType, 1, SearchParam_SortByTypes.SortByNumber)
            strSql = clsGL_Year.GetSQL_Update_YearStatus(clsGL_Calendar.GetFMS_GL_Calendar(typJournal.GL_PeriodID, typConnection).YearID, lGLStatusOpen, typConnection)

            Return typConnection.dbcConnector.ExecTransaction(strSql)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return False
        End Try
    End Function
End Class
