''' <summary>
''' Turns asset depreciation rows into an adjustment journal and can undo the distributed mark for a
''' journal. GenerateDistributions first has GetSaveJournalHeader build a header for the current
''' period. Inside one transaction on typConnection's connector, it inserts the header, then for
''' each row writes the distribution details returned by the general ledger client and sets the
''' row's distributed flag to YES. It then builds journal details from those distributions, updates
''' the header's amount and date, and commits or rolls back. CancelJournal finds the depreciation
''' ids referenced by a journal's distribution details and sets their flags back to NO.
''' </summary>
Public Class clsDistributions_Depreciation

    ''' <summary>
    ''' Only fills a header object in memory; nothing is written to the database. On any lookup
    ''' failure it returns before the fields are set, so GenerateDistributions relies on its own
    ''' JournalTypeID &gt; 0 test to stop the run.
    ''' </summary>
    Private Shared Function GetSaveJournalHeader(lDocTypeID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                 Optional sCategoryDesc As String = "") As LANTAVIA.Entities.cls_FMS_JournalHeader
        Dim typJournal As New LANTAVIA.Entities.cls_FMS_JournalHeader
        Try
            Dim lJournalTypeID As Long
            Dim lFollowID As Long
            Dim typGLPeriod As New LANTAVIA.Entities.cls_FMS_GL_Calendar
            'the journal will be saved within the current period
            If Not clsGL_CalendarFunction.GetGLPeriodID(Now, typGLPeriod, True,
                                                    typConnection, LANTAVIA.Enums.eGLPeriodStatusField.PurchasesLedger) Then
                typConnection.chlHandler.MLMsg_Handler("CurrentPeriodNotFound", MsgBoxStyle.Exclamation)
                Return typJournal
            End If

            ' A parameter id below 1 counts as not found, and the header is returned unfilled.
            lJournalTypeID = typConnection.prmParameters.GetParamID("JOURNAL_TYPE", 5, LANTAVIA.Entities.cls_FMS_JournalHeader.eJournalTypeName.Adjustment, 6)
            If lJournalTypeID < 1 Then Return typJournal
            lFollowID = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", 5, LANTAVIA.Entities.cls_FMS_JournalHeader.eReviewProcessStatusName.Follow, 6)
            If lFollowID < 1 Then Return typJournal

            With typJournal
                .Active = LANTAVIA.Enums.YesNoType.YES
                .CreatedByID = typConnection.chlHandler.UserID
                .CreatedDate = Now
                ' The header counts as approved by the creating user at the same moment it is
                ' created.
                .ApprovedByID = typConnection.chlHandler.UserID
                .ApprovedDate = .CreatedDate
                .BatchNo = ""  'journal entry from code not from screen
                .JournalDate = Now
                .GL_PeriodID = typGLPeriod.ID
                ' With a category such as "Vehicles", the description becomes the journal type's
                ' description followed by " - Vehicles".
                If sCategoryDesc <> "" Then
                    .JournalDescription = typConnection.prmParameters.GetParamClass("JOURNAL_TYPE", lJournalTypeID).Description & " - " & sCategoryDesc
                Else
                    .JournalDescription = typConnection.prmParameters.GetParamClass("JOURNAL_TYPE", lJournalTypeID).Description
                End If
                .JournalNo = ""
                .JournalReference = ""
                .JournalTypeID = lJournalTypeID
                .PostedByID = 0
                .ReverseJournalReferenceID = 0
                .ReviewProcessStatusID = lFollowID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return typJournal
    End Function
    ''' <summary>
    ''' Returns True on success or when the view is empty. lPreviewJournalHeaderID is reset to 0 and
    ''' then receives the new header's identity. Each row must supply the ID, AssetID, BookDepr,
    ''' CategoryID, GLAccountID, GLLocationID and DeprDate columns.
    ''' </summary>
    Public Shared Function GenerateDistributions(ByVal dtvDataView As DataView, ByRef lPreviewJournalHeaderID As Long,
                                                 lGLPeriodID As Long, prgProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_ProgressBar,
                                                 lblProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_Label, typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                 Optional bHasSummary As Boolean = False, Optional sCategoryDesc As String = "") As Boolean

        Dim bResult As Boolean = False
        Dim SqlStr As String = ""
        Dim lTotalItems As Integer
        Dim i As Integer
        Dim j As Integer
        Dim lDepreciationID As Long
        Dim typDistDetailList As List(Of LANTAVIA.Entities.cls_FMS_DistributionDetail)
        Dim typAMSDist As New LANTAVIA.Entities.cls_AMSDistribution
        Dim dblJournalTotal As Double = 0
        Dim typGLCalendar As New LANTAVIA.Entities.cls_FMS_GL_Calendar
        Dim typJournal As LANTAVIA.Entities.cls_FMS_JournalHeader
        Dim lTotalDeprRecords As Long = 0
        Dim dteStartDate As Date
        Dim dteEndDate As Date
        Dim lDocTypeID As Long
        Try
            lPreviewJournalHeaderID = 0
            lDocTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", 5, eDocumentReferenceType.AssetDepreciation, 6)

            ' A trailing summary row is left out of the progress count, so 11 rows give a maximum
            ' of 10. The loop below still visits every row and skips only those whose ID is
            ' DBNull.
            If bHasSummary = True Then
                lTotalItems = dtvDataView.Count - 1
            Else
                lTotalItems = dtvDataView.Count
            End If

            prgProgress.Value = 0
            prgProgress.Maximum = lTotalItems
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & lTotalItems
            ' Lets the form repaint the progress controls before the long database work starts.
            Application.DoEvents()

            If dtvDataView.Count > 0 Then
                ' The header is built before the transaction opens, so a failed lookup here never
                ' leaves a transaction to clean up.
                typJournal = GetSaveJournalHeader(lDocTypeID, typConnection, sCategoryDesc)

                'begin transaction
                bResult = typConnection.dbcConnector.BeginTransaction()

                'save journal
                If bResult Then
                    bResult = (typJournal.JournalTypeID > 0)
                End If

                If bResult Then
                    ' SqlStr is still empty here, so this is a plain assignment.
                    SqlStr &= clsJournalHeader.GetSQL_Insert_FMS_JournalHeader(typJournal, True, typConnection) & vbNewLine & vbNewLine
                    bResult = typConnection.dbcConnector.ExecTransaction(SqlStr)

                    ' Identity is read even if the insert failed. A value below 1 then forces
                    ' bResult to False and leads to the rollback further down.
                    lPreviewJournalHeaderID = typConnection.dbcConnector.Identity
                End If

                If lPreviewJournalHeaderID < 1 Then
                    bResult = False
                End If

                If bResult Then
                    For i = 0 To dtvDataView.Count - 1
                        If Not IsDBNull(dtvDataView(i)("ID")) Then
                            With dtvDataView(i)
                                typAMSDist.AssetDeprID = .Item("ID")
                                typAMSDist.AssetID = .Item("AssetID")
                                typAMSDist.Amount = .Item("BookDepr")
                                typAMSDist.CategoryID = .Item("CategoryID")

                                typAMSDist.GLAccountID = .Item("GLAccountID")
                                typAMSDist.GLLocationID = .Item("GLLocationID")

                                ' A row with a DBNull DeprDate reuses the previous row's date.
                                ' dteEndDate holds the latest date seen so far and starts at
                                ' Date's default minimum, so it only ever moves forward.
                                If Not IsDBNull(.Item("DeprDate")) Then
                                    dteStartDate = .Item("DeprDate")
                                End If
                                If dteStartDate > dteEndDate Then
                                    dteEndDate = dteStartDate
                                End If
                            End With ' dtvDataView(i)

                            ' The running latest date is passed, not this row's own date. If an
                            ' earlier row is dated later than this one, the earlier date is used.
                            typDistDetailList = Mod_GlobalVariables.gcsiClient.GeneralLedger.GetDistributionDetail_Depreciation(lDocTypeID, lPreviewJournalHeaderID, lGLPeriodID, dteEndDate, typAMSDist)
                            ' An empty or missing detail list stops the whole run, so the
                            ' transaction is rolled back and no row is marked.
                            If typDistDetailList Is Nothing OrElse typDistDetailList.Count = 0 Then
                                bResult = False
                                Exit For
                            End If

                            SqlStr = ""
                            For j = 0 To typDistDetailList.Count - 1
                                ' Only positive amounts are summed, so a pair of +100 and -100
                                ' lines adds 100 to the journal total.
                                If typDistDetailList(j).Amount > 0 Then
                                    dblJournalTotal = dblJournalTotal + typDistDetailList(j).Amount
                                End If
                                SqlStr &= clsDistributionDetailFunction.GetSQL_Insert_FMS_DistributionDetail(typDistDetailList(j), typConnection) & vbNewLine
                            Next ' j

                            lDepreciationID = dtvDataView(i)("ID")
                            'mark the depreciation record as distributed
                            SqlStr &= clsAssetDepreciation.GetSQL_UpdateDepreciationDistributedFlag(lDepreciationID, LANTAVIA.Enums.YesNoType.YES, typConnection) & vbNewLine & vbNewLine

                            ' This row's detail inserts and its flag update run as one batch
                            ' inside the open transaction.
                            bResult = typConnection.dbcConnector.ExecTransaction(SqlStr)
                            If bResult = False Then
                                Exit For
                            End If
                            ' Counts the rows actually written. The commit below depends on this
                            ' count.
                            lTotalDeprRecords += 1

                            prgProgress.Increment(1)
                            ' The label shows the row position, so it can jump past skipped rows,
                            ' while the bar only moves for rows that were processed.
                            lblProgress.Text = i + 1 & " / " & lTotalItems
                            Application.DoEvents()
                        End If
                    Next ' i
                End If

                ' Keeps the journal date inside the chosen period. If the latest depreciation date
                ' falls outside it, or no dated row was seen, the period's end date is used.
                typGLCalendar = clsGL_Calendar.GetFMS_GL_Calendar(lGLPeriodID, typConnection)
                If dteEndDate < typGLCalendar.PeriodStartDate Or dteEndDate > typGLCalendar.PeriodEndDate Then
                    dteEndDate = typGLCalendar.PeriodEndDate
                End If

                'update journal header & save journal details from distributions
                If bResult Then
                    ' Has to run after the loop, because the journal details are built from the
                    ' distribution rows already inserted under this header.
                    SqlStr = clsJournalDetail.GetSQL_SaveJournalDetailFromDistribution(lPreviewJournalHeaderID, typConnection) & vbNewLine & vbNewLine
                    bResult = typConnection.dbcConnector.ExecTransaction(SqlStr)
                End If

                If bResult Then
                    SqlStr = clsJournalHeader.GetSQL_UpdateAmountAndDate(CDec(dblJournalTotal), lPreviewJournalHeaderID, dteEndDate, lGLPeriodID, typConnection) & vbNewLine & vbNewLine
                    bResult = typConnection.dbcConnector.ExecTransaction(SqlStr)
                End If

                If bResult Then
                    ' If no depreciation row was written, the header insert is rolled back.
                    ' bResult stays True and lPreviewJournalHeaderID keeps the identity read
                    ' earlier.
                    If lTotalDeprRecords > 0 Then
                        bResult = typConnection.dbcConnector.CommitTransaction()
                    Else
                        typConnection.dbcConnector.RollbackTransaction()
                    End If
                Else
                    typConnection.dbcConnector.RollbackTransaction()
                    If Not typConnection.dbcConnector.GetErrorException() Is Nothing Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                End If
            Else
                ' An empty view succeeds without opening a transaction or creating a header.
                bResult = True
            End If

            ' The progress controls are hidden only on failure. After a success they stay visible
            ' at their final values.
            If Not bResult Then
                prgProgress.Visible = False
                lblProgress.Visible = False
            End If
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            typConnection.dbcConnector.RollbackTransaction()
            bResult = False
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Only resets the distributed flags. Returns False when the query reports an error or the
    ''' update batch fails; after an exception the result is the function's default False.
    ''' </summary>
    Public Shared Function CancelJournal(typJournal As LANTAVIA.Entities.cls_FMS_JournalHeader, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim lDeprID As Long
        Dim sqlStr As String = ""

        Try
            ' DISTINCT makes sure a depreciation id that has several detail lines is reset only
            ' once.
            sqlStr = " SELECT Distinct DocumentRefID FROM FMS_DistributionDetail "
            sqlStr &= " WHERE JournalHeaderID = " & typJournal.ID

            Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sqlStr)
            ' Only an error state stops here. An empty result leaves sqlStr empty, and that empty
            ' batch is still passed to ExecTransaction.
            If typConnection.dbcConnector.DatasetIsEmpty(dst) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                Return False
            End If

            sqlStr = ""
            Dim i As Integer
            For i = 0 To dst.Tables(0).Rows.Count - 1
                lDeprID = CType(dst.Tables(0).Rows(i).Item("DocumentRefID"), Long)

                'mark the depreciation record as not distributed
                sqlStr = sqlStr & clsAssetDepreciation.GetSQL_UpdateDepreciationDistributedFlag(lDeprID, LANTAVIA.Enums.YesNoType.NO, typConnection) & vbNewLine & vbNewLine
            Next

            ' All flag resets are sent as one batch, so each depreciation record is updated in the
            ' same call.
            CancelJournal = typConnection.dbcConnector.ExecTransaction(sqlStr)
            If Not CancelJournal Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Function

End Class
