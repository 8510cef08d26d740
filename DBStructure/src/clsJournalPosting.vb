' Posts general-ledger journals, or reverses their posting, by turning each journal into one
' guarded SQL batch. PostJournal drives the run: it draws one batch number, loads each journal
' with its lines through GetJournalDetailForPosting, and asks GetSQL_PostJournal for SQL. That SQL
' checks the lines sum to zero, updates the header's posting fields and status, and saves monthly
' and yearly GL movements built by the two movement helpers. Tax journals also get BAS manual
' entries from CreateTaxJournalBASEntry inside the same transaction. Three review-status IDs are
' cached in shared fields, and GetStatusIDs must fill them before any SQL that sets a status is
' built.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsJournalPosting

    ''' <summary>
    ''' Shared cache of review-status IDs, loaded once per process by GetStatusIDs. PostJournal uses
    ''' a zero value here as the sign that the cache has not been loaded yet.
    ''' </summary>
    Private Shared _lStatusID_Posted As Long
    Private Shared _lStatusID_Correcting As Long
    Private Shared _lStatusID_CorrectingPosted As Long

    ''' <summary>
    ''' Returns "" when the query fails or returns no row. The error is reported through the handler
    ''' and not raised, so callers must test for an empty result.
    ''' </summary>
    Public Shared Function GetJournalPostingBatchNo(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sBatchNo As String = ""

        Try


            Dim sSQL As String = ""
            ' GenerateNumber returns an SQL expression, not a value, so it is wrapped in a SELECT
            ' and the database computes the next batch number.
            sSQL = " SELECT (" & _
                   clsCommonFunctions.GenerateNumber("JOURNAL_POSTING_BATCHNO", typConnection, "", "", False, "", 0, False) & ") AS [BatchNo] "
            Dim dsInfo As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsInfo)
                Case TrueFalseErrorType.[Error]
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.[False]
                    sBatchNo = dsInfo.Tables(0).Rows(0)("BatchNo")
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetJournalPostingBatchNo = sBatchNo


    End Function

    ''' <summary>
    ''' Posts, or reverses when bIsReverse is set, each journal whose header ID is in dtlTable's
    ''' "ID" column; "JournalNo" is read only for the audit text. With bWithinTransaction set, every
    ''' statement joins the caller's open transaction and the caller commits. Otherwise each journal
    ''' commits or fails on its own. Returns False when the table is Nothing, the status IDs cannot
    ''' be loaded, or no batch number is produced.
    ''' </summary>
    Public Shared Function PostJournal(ByVal dtlTable As DataTable, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bWithinTransaction As Boolean = False, Optional ByVal bIsReverse As Boolean = False) As Boolean

        Dim bTransactionStarted As Boolean = False

        Try


            If IsNothing(dtlTable) Then
                Exit Function
            End If

            Dim sSQL As String = ""
            Dim i As Integer
            Dim sBatchNo As String = ""
            Dim typJournal As cls_FMS_JournalHeader

            ' GetStatusIDs runs only on the first call, because the IDs stay in the shared fields
            ' after that.
            If _lStatusID_Posted = 0 Then
                If Not GetStatusIDs(typConnection) Then
                    Return False
                End If
            End If

            ' One batch number is shared by every journal posted in this call.
            sBatchNo = clsJournalPosting.GetJournalPostingBatchNo(typConnection)
            If sBatchNo = "" Then
                Exit Function
            End If

            With dtlTable

                For i = 0 To .Rows.Count - 1
                    ' A journal that fails validation comes back as a fresh header.
                    ' GetSQL_PostJournal then returns "" for it, and the loop moves on to the next
                    ' journal without stopping the run.
                    typJournal = clsJournalPosting.GetJournalDetailForPosting(.Rows(i)("ID"), typConnection, bIsReverse)
                    sSQL = clsJournalPosting.GetSQL_PostJournal(sBatchNo, typJournal, typConnection, bIsReverse)
                    If sSQL = "" Then
                        Continue For
                    End If
                    ' GetSQL_PostJournal returns this marker statement when it hits an exception.
                    ' The statement is run so the error is logged, but nothing is posted for this
                    ' journal.
                    If sSQL.StartsWith("EXEC LogCriticalError ") Then
                        If bWithinTransaction Then
                            typConnection.dbcConnector.ExecTransaction(sSQL)
                        Else
                            clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
                        End If
                        Continue For
                    End If

                    ' Tax journals, where the journal type matches parameter 19 of JOURNAL_TYPE,
                    ' need BAS manual entries. The posting SQL and those entries run in one
                    ' transaction, so a failure in either one rolls back both.
                    If typJournal.JournalTypeID = clsParamVar.GetID(typConnection, "JOURNAL_TYPE", 19, ReturnTypes.NumField1, False) Then
                        If Not bWithinTransaction Then
                            bTransactionStarted = typConnection.dbcConnector.BeginTransaction()
                        End If

                        ' The result of BeginTransaction is overwritten here, so from this point
                        ' the flag only records whether each step succeeded.
                        bTransactionStarted = typConnection.dbcConnector.ExecTransaction(sSQL)

                        If bTransactionStarted Then
                            bTransactionStarted = clsJournalPosting.CreateTaxJournalBASEntry(typJournal, typConnection)
                        End If

                        If Not bWithinTransaction Then
                            If bTransactionStarted Then
                                bTransactionStarted = typConnection.dbcConnector.CommitTransaction()
                            End If
                            ' This path runs when the SQL, the BAS entries or the commit failed.
                            ' Any connector exception is reported, then cleared so it is not
                            ' reported again for a later journal.
                            If Not bTransactionStarted Then
                                typConnection.dbcConnector.RollbackTransaction()
                                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                    typConnection.dbcConnector.ClearErrorException()
                                End If
                            End If
                        End If
                        ' A tax journal whose transaction failed is skipped, which also means no
                        ' audit entry is written for it.
                        If Not bTransactionStarted Then
                            Continue For
                        End If
                    End If

                    If bWithinTransaction Then
                        bTransactionStarted = typConnection.dbcConnector.ExecTransaction(sSQL)
                    Else
                        ' Outside a caller's transaction, CompleteTransaction runs the SQL as its
                        ' own unit and reports success.
                        bTransactionStarted = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
                    End If


                    ' An audit record is written only when the SQL succeeded. It is written as a
                    ' MODIFY on the journal header and joins the caller's transaction when there
                    ' is one.
                    If bTransactionStarted Then
                        clsAuditLog.AuditLog(ENumAuditLog_SourceName.FMS_Journal_Header, EnumAuditLog_Action.MODIFY, .Rows(i)("ID"), "Journal No : " & .Rows(i)("JournalNo"), typConnection, bWithinTransaction)
                    End If
                Next
            End With

            bTransactionStarted = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bTransactionStarted


    End Function

    ''' <summary>
    ''' Builds the UPDATE that stamps or clears a header's posting details and sets its review
    ''' status. A reversal blanks the poster and batch and nulls PostedDate. A normal posting
    ''' records the current user, the server time from getdate() and the batch number. Returns "" if
    ''' building the text throws.
    ''' </summary>
    Private Shared Function GetSQL_UpdateJournalHeaderPostingInfo(ByVal sBatchNo As String, ByVal lJournalID As Long, ByVal lStatusID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal bIsReverse As Boolean) As String
        Dim sSQL As String = ""

        Try

            sSQL = " UPDATE [FMS_JournalHeader] " & vbNewLine

            sSQL += " SET " & vbNewLine
            If bIsReverse = True Then
                sSQL += "   [PostedByID] = '' " & vbNewLine
                sSQL += " , [PostedDate] = NULL " & vbNewLine
                sSQL += " , [BatchNo] = '' " & vbNewLine
            Else
                sSQL += "   [PostedByID] = " & typConnection.chlHandler.UserID & "" & vbNewLine
                sSQL += " , [PostedDate] = getdate() " & vbNewLine
                sSQL += " , [BatchNo] = " & typConnection.dbcConnector.Str2SQL(sBatchNo) & "" & vbNewLine
            End If

            ' The status is applied in both directions. The caller supplies the posted or
            ' corrected-posted ID for a posting, and the reversal status for a reversal.
            sSQL += " , [ReviewProcessStatusID] = " & lStatusID & "" & vbNewLine

            sSQL += " WHERE " & vbNewLine
            sSQL += "   [ID] = " & lJournalID & vbNewLine & vbNewLine


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_UpdateJournalHeaderPostingInfo = sSQL

    End Function


    ''' <summary>
    ''' Loads an active journal header and all its lines into an entity ready for posting. If the
    ''' header is missing or inactive, the result keeps the empty line array set below. If any line
    ''' fails a check, an error is shown and a fresh header is returned, so the caller treats the
    ''' journal as not postable.
    ''' </summary>
    Private Shared Function GetJournalDetailForPosting(ByVal lJournalHeaderID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal bIsReverse As Boolean) As cls_FMS_JournalHeader

        Dim typJournal As New cls_FMS_JournalHeader
        Dim typJournalDetail As cls_FMS_JournalDetail
        Dim i As Integer

        typJournal.JournalDetail = {}

        Try


            Dim sSQL As String = ""
            Dim dsInfo As DataSet
            Dim rowInfo As DataRow
            ' The company's operating currency is read once here, so that lines in that currency
            ' can be given CurrencyID 0 further down.
            Dim lFxCurrencyID As Long = clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID


            sSQL += " SELECT "
            sSQL += "     H.JournalNo "
            sSQL += "   , H.GL_PeriodID AS [GL_PeriodID] "
            sSQL += "   , H.ReviewProcessStatusID AS [ReviewProcessStatusID] "
            sSQL += "   , Param.NumField1 AS [JournalTypeEnum] "
            sSQL += "   , H.JournalTypeID AS [JournalTypeID] "
            sSQL += "   , H.SalePurchaseFlag AS [SalePurchaseFlag] "
            sSQL += "   , H.TaxAmount AS [TaxAmount] "
            sSQL += "   , H.TaxOverrideFlag AS [TaxOverrideFlag] "
            sSQL += "   , H.JournalDescription AS [JournalDescription] "
            sSQL += "   , H.JournalDate AS [JournalDate] "
            sSQL += "   , H.CreatedByID AS [CreatedByID] "
            sSQL += "   , H.JournalReference AS [JournalReference] "
            sSQL += "   , FMS_GL_Account.GL_AccountNo "
            sSQL += "   , FMS_GL_Location.Code AS LocationCode"
            ' The amount is rounded to two places in SQL so the loop can spot lines stored with
            ' more than two decimals.
            sSQL += "   , ROUND(D.Amount, 2) AS RoundedAmount "
            sSQL += "   , D.* "
            sSQL += " FROM FMS_JournalHeader AS [H] "
            ' LEFT JOIN returns one row per detail line, each repeating the header columns. A
            ' header with no lines still returns one row, with null detail columns.
            sSQL += " LEFT JOIN FMS_JournalDetail AS [D] ON H.ID = D.JournalHeaderID "
            sSQL += " LEFT JOIN Param ON Param.ID = H.JournalTypeID "
            sSQL += " LEFT JOIN FMS_GL_Account ON FMS_GL_Account.ID = D.GL_AccountID "
            sSQL += " LEFT JOIN FMS_GL_Location ON FMS_GL_Location.ID = D.GL_LocationID "

            sSQL += " WHERE H.Active = " & LANTAVIA.Enums.YesNoType.Yes & ""
            sSQL += " AND   H.ID = " & lJournalHeaderID & ""

            dsInfo = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsInfo)
                Case TrueFalseErrorType.[Error]
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.[False]
                    With dsInfo.Tables(0)
                        ' Header fields are the same on every row, so they are taken from the
                        ' first row only.
                        rowInfo = .Rows(0)
                        typJournal.ID = lJournalHeaderID
                        typJournal.JournalNo = rowInfo("JournalNo")
                        typJournal.GL_PeriodID = rowInfo("GL_PeriodID")
                        typJournal.ReviewProcessStatusID = rowInfo("ReviewProcessStatusID")
                        typJournal.JournalTypeID = rowInfo("JournalTypeID")
                        ' An end-of-year journal type makes the movement helpers write to the EOY
                        ' amount fields and not to the month-to-date or year-to-date fields.
                        If rowInfo("JournalTypeEnum") = eJournalType.EOY_JOURNAL Then
                            typJournal._IsEOYJournal = True
                        End If

                        typJournal.SalePurchaseFlag = rowInfo("SalePurchaseFlag")
                        typJournal.TaxAmount = rowInfo("TaxAmount")
                        typJournal.TaxOverrideFlag = rowInfo("TaxOverrideFlag")
                        typJournal.JournalDescription = rowInfo("JournalDescription")
                        typJournal.JournalDate = rowInfo("JournalDate")
                        typJournal.CreatedByID = rowInfo("CreatedByID")
                        typJournal.JournalReference = rowInfo("JournalReference").ToString
                        rowInfo = Nothing

                        ' The array holds one slot per returned row. The counter i, which starts
                        ' at 0, fills it in row order.
                        ReDim typJournal.JournalDetail(.Rows.Count - 1)

                        Dim nRowInfo As DataRow

                        For Each nRowInfo In .Rows
                            ' A null or missing account number becomes "" through ToString. A line
                            ' without a valid GL account therefore rejects the whole journal,
                            ' naming its journal and line number.
                            If nRowInfo("GL_AccountNo").ToString = "" Then
                                Dim sMsg As String = typConnection.chlHandler.GetMLMessage("clsJournalPosting_3", _
                                                                                            New String() {typJournal.JournalNo, _
                                                                                                            nRowInfo("JournalLineNo").ToString})

                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, sMsg, MsgBoxStyle.Critical)
                                typJournal = New cls_FMS_JournalHeader
                                GoTo ErrHandler
                            End If

                            ' A line without a location code is rejected the same way.
                            If nRowInfo("LocationCode").ToString = "" Then
                                Dim sMsg As String = typConnection.chlHandler.GetMLMessage("clsJournalPosting_4", _
                                                                                             New String() {typJournal.JournalNo, _
                                                                                                             nRowInfo("JournalLineNo").ToString})

                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, sMsg, MsgBoxStyle.Critical)
                                typJournal = New cls_FMS_JournalHeader
                                GoTo ErrHandler
                            End If

                            ' This rejects amounts with more than two decimals. For example, a
                            ' stored 10.005 rounds to 10.01, the two values differ, and the
                            ' journal is not posted.
                            If nRowInfo("RoundedAmount") <> nRowInfo("Amount") Then
                                Dim sMsg As String = typConnection.chlHandler.GetMLMessage("clsJournalPosting_5", _
                                                                                                 New String() {typJournal.JournalNo, _
                                                                                                                 nRowInfo("JournalLineNo").ToString})

                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, sMsg, MsgBoxStyle.Critical)
                                typJournal = New cls_FMS_JournalHeader
                                GoTo ErrHandler
                            End If

                            typJournalDetail = New cls_FMS_JournalDetail

                            ' For a reversal every amount has its sign flipped, so 150.00 is
                            ' posted as -150.00 and cancels the original movements.
                            typJournalDetail.Amount = Val(nRowInfo("Amount").ToString)
                            If bIsReverse = True Then
                                typJournalDetail.Amount *= -1
                            End If
                            typJournalDetail.Description = nRowInfo("Description").ToString
                            typJournalDetail.GL_AccountID = nRowInfo("GL_AccountID")
                            typJournalDetail.GL_LocationID = nRowInfo("GL_LocationID")
                            typJournalDetail.ID = nRowInfo("ID")
                            typJournalDetail.JournalHeaderID = nRowInfo("JournalHeaderID")
                            typJournalDetail.JournalLineNo = nRowInfo("JournalLineNo")
                            typJournalDetail.BASCategoryID = nRowInfo("BASCategoryID")
                            typJournalDetail.CurrencyID = nRowInfo("CurrencyID")
                            'If the Currency is OperCurrency then set it to 0 for FX purposes
                            If typJournalDetail.CurrencyID = lFxCurrencyID Then typJournalDetail.CurrencyID = 0

                            typJournalDetail.ExchangeRate = nRowInfo("ExchangeRate")

                            typJournal.JournalDetail(i) = typJournalDetail
                            i += 1
                        Next
                    End With
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
' Both the validation jumps and the normal flow end here, so the caller always gets a header
' object, even if it is empty.
ErrHandler:
        GetJournalDetailForPosting = typJournal

    End Function

    ''' <summary>
    ''' Wraps one journal line as a monthly movement for the journal's period. The signed amount
    ''' goes into the EOY field for end-of-year journals and into the month-to-date field otherwise.
    ''' </summary>
    Private Shared Function GetGLMonthlyMovementFromJournal(ByVal lGLPeriodID As Long, ByVal typJournalDetail As cls_FMS_JournalDetail, ByVal bIsEOYJournal As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Dim typMnthlyMvmt As New cls_FMS_GL_MonthlyMovement

        Try


            typMnthlyMvmt.GLAccountID = typJournalDetail.GL_AccountID
            typMnthlyMvmt.GLLocationID = typJournalDetail.GL_LocationID
            typMnthlyMvmt.GLPeriodID = lGLPeriodID
            If bIsEOYJournal = True Then
                typMnthlyMvmt.EOYMovementAmount = typJournalDetail.Amount
            Else
                typMnthlyMvmt.MTDMovementAmount = typJournalDetail.Amount
            End If
            typMnthlyMvmt.CurrencyID = typJournalDetail.CurrencyID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetGLMonthlyMovementFromJournal = typMnthlyMvmt
    End Function

    ''' <summary>
    ''' Same as the monthly version, but keyed by the GL year that contains the period. When no year
    ''' is found, the fields are left unfilled, and GetSQL_PostJournal rejects any GLYearID below 1.
    ''' </summary>
    Private Shared Function GetGLYearlyMovementFromJournal(ByVal lGLPeriodID As Long, ByVal typJournalDetail As cls_FMS_JournalDetail, ByVal bIsEOYJournal As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Dim typYearlyMvmt As New cls_FMS_GL_YearlyMovement

        Try
            Dim lYrID As Long = clsGL_Calendar.GetGLYearID(lGLPeriodID, typConnection)
            If lYrID > 0 Then

                typYearlyMvmt.GLAccountID = typJournalDetail.GL_AccountID
                typYearlyMvmt.GLLocationID = typJournalDetail.GL_LocationID
                typYearlyMvmt.GLYearID = lYrID
                If bIsEOYJournal = True Then
                    typYearlyMvmt.EOYMovementAmount = typJournalDetail.Amount
                Else
                    typYearlyMvmt.YTDMovementAmount = typJournalDetail.Amount
                End If
                typYearlyMvmt.CurrencyID = typJournalDetail.CurrencyID
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetGLYearlyMovementFromJournal = typYearlyMvmt
    End Function


    ''' <summary>
    ''' Builds one SQL batch that posts or reverses a single journal. It returns "" when the journal
    ''' is empty, a GL year cannot be found, or the lines do not net to zero. It returns an "EXEC
    ''' LogCriticalError" statement when an exception occurs. On success, the header update and all
    ''' movement saves sit inside an IF EXISTS ... BEGIN ... END block.
    ''' </summary>
    Private Shared Function GetSQL_PostJournal(ByVal sBatchNo As String, ByVal typJournal As LANTAVIA.Entities.cls_FMS_JournalHeader, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal bIsReverse As Boolean) As String
        Dim sSQL As String = ""
        Dim i As Integer

        Try


            Dim typMnthlyMvmt As New cls_FMS_GL_MonthlyMovement
            Dim typYearlyMvmt As New cls_FMS_GL_YearlyMovement
            Dim nTotalAmount As Decimal = 0
            Dim sBASCategorySQL As String = ""
            Dim lJnlStatusID As Long

            ' A fresh header left by a failed load has no journal number, so nothing is built for
            ' it.
            If typJournal.JournalNo = "" Then
                GetSQL_PostJournal = ""
                Exit Function
            End If

            With typJournal

                For i = 0 To .JournalDetail.Length - 1

                    ' When journal line exchange rate is different,
                    ' perform FX rounding on the journal line amounts and taxes to pay amounts
                    ' when checking if zero-sum.
                    If .JournalDetail(i).ExchangeRate <> 0 Then
                        ' Lines with a non-zero exchange rate are converted by dividing by the
                        ' rate before they are summed. For example, lines of 100 and -100 at rate
                        ' 0.5 give 200 + -200 = 0, which passes the check. A zero rate falls back
                        ' to the raw amount, which avoids dividing by zero.
                        nTotalAmount = nTotalAmount + gcmlFunction.RoundNumber(.JournalDetail(i).Amount / .JournalDetail(i).ExchangeRate, -1)
                    Else
                        nTotalAmount = nTotalAmount + .JournalDetail(i).Amount
                    End If

                    typMnthlyMvmt = clsJournalPosting.GetGLMonthlyMovementFromJournal(.GL_PeriodID, .JournalDetail(i), ._IsEOYJournal, typConnection)
                    typYearlyMvmt = clsJournalPosting.GetGLYearlyMovementFromJournal(.GL_PeriodID, .JournalDetail(i), ._IsEOYJournal, typConnection)
                    ' If one line has no GL year, everything built so far is dropped, so none of
                    ' the journal is posted.
                    If typYearlyMvmt.GLYearID < 1 Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception("Error occured while getting GLYearID. GLYearID = " & typYearlyMvmt.GLYearID), MsgBoxStyle.Critical)
                        sSQL = ""
                        Exit For
                    End If

                    sSQL += clsGLMonthlyMovement.GetSQL_Save_MonthlyMovement(typMnthlyMvmt, typConnection, False)
                    sSQL += clsGLYearlyMovement.GetSQL_Save_YearlyMovement(typYearlyMvmt, typConnection)

                Next
            End With
            If sSQL <> "" Then

                ' The balance check runs after all lines are summed. A non-zero total is reported
                ' with the journal number and the total, and nothing is posted.
                If nTotalAmount <> 0 Then
                    typConnection.chlHandler.MLMsg_Handler("clsJournalPosting_1", _
                                                                      MsgBoxStyle.Exclamation, _
                                                                      New String() {typJournal.JournalNo, nTotalAmount})
                    sSQL = ""
                Else

                    ' The guard makes the batch safe to run twice. A posting applies only while
                    ' PostedDate is still null, and a reversal applies only after it has been set,
                    ' so a second run changes nothing.
                    If bIsReverse = True Then
                        sBASCategorySQL = "IF EXISTS(SELECT ID FROM FMS_JournalHeader WHERE PostedDate IS NOT NULL AND ID = " & typJournal.ID & ")" & vbNewLine
                    Else
                        sBASCategorySQL = "IF EXISTS(SELECT ID FROM FMS_JournalHeader WHERE PostedDate IS NULL AND ID = " & typJournal.ID & ")" & vbNewLine
                    End If

                    sBASCategorySQL += "BEGIN " & vbNewLine

                    If bIsReverse = True Then
                        ' A reversal takes the status parameter 1 of
                        ' JOURNAL_REVIEW_PROCESS_STATUS. A normal posting of a journal that is in
                        ' the Correcting status moves it to CorrectingPosted, and every other
                        ' journal moves to Posted.
                        lJnlStatusID = clsParamVar.GetID(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", 1, ReturnTypes.NumField1, False)
                    Else
                        If typJournal.ReviewProcessStatusID = _lStatusID_Correcting Then
                            lJnlStatusID = _lStatusID_CorrectingPosted
                        Else
                            lJnlStatusID = _lStatusID_Posted
                        End If
                    End If

                    ' The header update is placed before the movement saves, and the whole batch
                    ' is wrapped in the guard block. The header and the movements are therefore
                    ' applied together, or skipped together.
                    sSQL = sBASCategorySQL & clsJournalPosting.GetSQL_UpdateJournalHeaderPostingInfo(sBatchNo, typJournal.ID, lJnlStatusID, typConnection, bIsReverse) & sSQL
                    sSQL += vbNewLine & " END " & vbNewLine
                End If

            End If
        Catch ex As Exception
            ' PostJournal recognises this prefix and runs the statement in place of posting.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_PostJournal = sSQL
    End Function

    ''' <summary>
    ''' Creates one BAS manual entry per BAS category used on the journal's lines, in the BAS period
    ''' that contains the journal date. Returns False if there is no such period, if any save fails,
    ''' or if an exception occurs. Entries saved before a failure are undone only by the caller's
    ''' rollback.
    ''' </summary>
    Private Shared Function CreateTaxJournalBASEntry(ByVal typJournal As cls_FMS_JournalHeader, ByVal typConnection As IConnectionVars) As Boolean
        Dim i As Integer
        Dim typManualBASEntry As cls_FMS_BAS_ManualEntry
        Dim nGSTFreeAmt, nTotalNetAmount, nBASCategoryNetAmount As Decimal
        Dim typBASCalendar As New cls_FMS_BAS_Calendar
        Dim dctNetAmount As New Dictionary(Of Long, Decimal)
        Dim lCatID As Long

        Try

            If Not clsBAS_Calendar.GetBASPeriod(typJournal.JournalDate, typBASCalendar, True, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("clsJournalPosting_2", _
                                                        MsgBoxStyle.Exclamation, _
                                                        New String() {typJournal.JournalNo, typConnection.mlpProcessor.FormatDate(typJournal.JournalDate, "DATE_Short")})

                Return False
            End If

            With typJournal
                For i = 0 To .JournalDetail.Length - 1
                    With .JournalDetail(i)
                        nBASCategoryNetAmount = .Amount
                        ' When SalePurchaseFlag is 0, the line amounts are negated before they
                        ' feed the BAS totals.
                        If typJournal.SalePurchaseFlag = 0 Then
                            nBASCategoryNetAmount = nBASCategoryNetAmount * -1
                        End If
                        ' Categories whose NumField1 is 1 are summed into nGSTFreeAmt. That sum is
                        ' the divisor used later when the override tax amount is shared out.
                        If .BASCategoryID > 0 AndAlso clsParamVar.GetValue(typConnection, "BAS_CATEGORY", ReturnTypes.Code, .BASCategoryID, ReturnTypes.NumField1, False, False) = 1 Then
                            nGSTFreeAmt += nBASCategoryNetAmount
                        End If
                        If .BASCategoryID > 0 Then
                            If Not dctNetAmount.ContainsKey(.BASCategoryID) Then
                                dctNetAmount.Add(.BASCategoryID, 0)
                            End If
                            ' Line amounts are added up per category, so several lines in one
                            ' category give a single BAS entry.
                            dctNetAmount(.BASCategoryID) += (nBASCategoryNetAmount)
                        End If
                    End With
                Next

                ' The journal's TaxAmount is used only when TaxOverrideFlag is set.
                nTotalNetAmount = .TaxAmount

                For i = 0 To dctNetAmount.Count - 1
                    lCatID = dctNetAmount.Keys(i)
                    nBASCategoryNetAmount = dctNetAmount(lCatID)

                    typManualBASEntry = New cls_FMS_BAS_ManualEntry
                    typManualBASEntry.BASCategoryID = lCatID
                    typManualBASEntry.BASPeriodID = typBASCalendar.ID
                    typManualBASEntry.CreatedByUserID = typJournal.CreatedByID
                    typManualBASEntry.CreatedDate = Now
                    typManualBASEntry.Description = typJournal.JournalDescription
                    typManualBASEntry.DocDate = typJournal.JournalDate
                    typManualBASEntry.DocNo = "Journal No. " & typJournal.JournalNo
                    typManualBASEntry.DocTypeID = clsParamVar.GetID(typConnection, "BAS_DOCUMENT_TYPE", 0, ReturnTypes.NumField1, False)
                    typManualBASEntry.LastUpdated = Now
                    typManualBASEntry.RefCode = typJournal.JournalNo
                    typManualBASEntry.RefName = typJournal.JournalNo
                    If typJournal.JournalReference.Trim <> "" Then
                        typManualBASEntry.RefName += " - " & typJournal.JournalReference
                    End If
                    typManualBASEntry.NetAmount = nBASCategoryNetAmount
                    ' A category whose NumField1 is 0 carries no GST. Its gross amount and
                    ' GST-free amount both equal the net amount.
                    If clsParamVar.GetValue(typConnection, "BAS_CATEGORY", ReturnTypes.Code, lCatID, ReturnTypes.NumField1, False, False) = 0 Then
                        typManualBASEntry.GrossAmount = nBASCategoryNetAmount
                        typManualBASEntry.GSTFreeAmount = nBASCategoryNetAmount
                    ElseIf typJournal.TaxOverrideFlag = YesNoType.Yes Then
                        ' divide amount per grouping by total amount to get % and multiply by the Override Tax Amount
                        typManualBASEntry.GSTAmount = gcmlFunction.RoundNumber((nBASCategoryNetAmount / nGSTFreeAmt) * nTotalNetAmount, -1)
                        typManualBASEntry.GrossAmount = typManualBASEntry.NetAmount + typManualBASEntry.GSTAmount
                    Else
                        ' multiply by the current tax rate to get the Tax Amount
                        Dim nTaxRate As Decimal = clsTax.GetDefaultTaxRate(typConnection)
                        ' Without an override, the default rate is a percentage. A net amount of
                        ' 200 at rate 10 gives GST 20 and gross 220.
                        typManualBASEntry.GSTAmount = gcmlFunction.RoundNumber(nBASCategoryNetAmount * (nTaxRate / 100), -1)
                        typManualBASEntry.GrossAmount = typManualBASEntry.NetAmount + typManualBASEntry.GSTAmount
                    End If

                    ' The first failed save stops the loop and returns False, so later categories
                    ' are not saved.
                    If Not clsManualBAS.SaveManualBAS(typManualBASEntry, True, typConnection) Then
                        Return False
                    End If
                Next
            End With

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the Posted, Correcting and CorrectingPosted status IDs by their codes 3, 6 and 7 under
    ''' JOURNAL_REVIEW_PROCESS_STATUS. Returns True only when all three resolve to positive IDs. A
    ''' partial load still leaves values in the shared fields.
    ''' </summary>
    Private Shared Function GetStatusIDs(ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            _lStatusID_Posted = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", SearchParam_Types.CODE, CStr(3), SearchParam_SortByTypes.Sort_Order)
            _lStatusID_Correcting = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", SearchParam_Types.CODE, CStr(6), SearchParam_SortByTypes.Sort_Order)
            _lStatusID_CorrectingPosted = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", SearchParam_Types.CODE, CStr(7), SearchParam_SortByTypes.Sort_Order)
            If _lStatusID_Posted > 0 And _lStatusID_Correcting > 0 And _lStatusID_CorrectingPosted > 0 Then
                bResult = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

End Class
