' Posts debtor journals to the general ledger. For a table of debtor journal IDs it creates one
' journal header, writes a distribution detail row for each journal distribution, and flags each
' journal as distributed. It then builds journal detail from those rows and sets the header's
' total and date, all inside one transaction. The three GenerateDistributions overloads differ
' only in the progress bar and label types they update; each calls GetJournalHeader once, then
' GetDebtorJournal and GetDistribution for every row. CancelJournal clears the distributed flag on
' every debtor journal that a header's distribution details point to. GetDebtorJournal and
' GetDistribution report and rethrow errors, so the caller's Catch rolls the transaction back.
Imports System.Windows.Forms
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA_DX_Controls
Public Class clsDistributions_DebtorJournal
	Implements IGLDistributionsInterface
	''' <summary>
	''' This procedure creates all distributions from journals
	''' </summary>
	Public Function GenerateDistributions(dtlTable As DataTable, ByRef lstPreviewJournalIDs As List(Of Long), prgProgress As ProgressBar, lblProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_Label, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean Implements IGLDistributionsInterface.GenerateDistributions
		' Returns True when everything committed, when the table is empty, or when every journal
		' was already distributed (that case rolls back). Returns False after a rollback on a
		' failed step.
		Dim bResult As Boolean
		Try
			' An empty table returns at once, so no transaction is opened and the progress
			' controls are never shown.
			If dtlTable.Rows.Count = 0 Then Return True
			Dim i As Integer = 0
			Dim lGLPeriodID As Long = 0
			Dim lDebtorJournalID As Long = 0
			Dim typGL_Calendar As New LANTAVIA.Entities.cls_FMS_GL_Calendar
			Dim typJournal As LANTAVIA.Entities.cls_FMS_DebtorJournal
			Dim cmdColl As LANTAVIA.Entities.cls_FMS_DistributionDetail()
			Dim strCombinedSQL As String = ""
			Dim typJournalHeader As LANTAVIA.Entities.cls_FMS_JournalHeader
			Dim lDocumentRefTypeID As Long
			Dim lDistributionHeaderID As Long
			Dim decTotalDistribution As Decimal = 0
			Dim lCount As Long = 0
			Dim dtmMinDate As Date = Nothing

			' Application.DoEvents here and in the loop repaints the bar and label while the work
			' runs on the UI thread.
			prgProgress.Value = 0
			prgProgress.Maximum = dtlTable.Rows.Count
			prgProgress.Visible = True
			lblProgress.Visible = True
			lblProgress.Text = "0 / " & dtlTable.Rows.Count
			Application.DoEvents()

			lDistributionHeaderID = 0
			' Looked up once and stamped as DocumentTypeID on every detail row this run creates.
			lDocumentRefTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.Financials, eDocumentReferenceType.Debtor_Journal, SearchParam_SortByTypes.Description)
			' Every insert and update below goes through ExecTransaction and shares this
			' transaction until the commit or rollback at the end.
			bResult = typConnection.dbcConnector.BeginTransaction()

			' Runs even if BeginTransaction failed. A header whose JournalTypeID is still 0 means
			' GetJournalHeader found no open debtors period or a missing parameter, and that
			' counts as failure.
			typJournalHeader = GetJournalHeader(typConnection)
			If bResult Then bResult = typJournalHeader.JournalTypeID > 0

			If bResult Then
				' The header is inserted first because its identity is needed as JournalHeaderID
				' on every distribution detail.
				strCombinedSQL = clsJournalHeader.GetSQL_Insert_FMS_JournalHeader(typJournalHeader, True, typConnection) & vbNewLine & vbNewLine
				bResult = typConnection.dbcConnector.ExecTransaction(strCombinedSQL)
				lDistributionHeaderID = typConnection.dbcConnector.Identity
			End If

			' Treats a missing identity as failure even when ExecTransaction reported success.
			If lDistributionHeaderID < 1 Then bResult = False

			' Added before the loop, whatever happens later, so the caller's list may receive 0 or
			' the ID of a header that is later rolled back.
			lstPreviewJournalIDs.Add(lDistributionHeaderID)

			If bResult Then
				For i = 0 To dtlTable.Rows.Count - 1
					' The table must have an "ID" column that converts to Long; a value that does
					' not convert throws into the Catch below.
					lDebtorJournalID = CType(dtlTable.Rows(i)("ID"), Long)
					typJournal = GetDebtorJournal(lDebtorJournalID, typConnection)

					lGLPeriodID = typJournal.GLPeriodID
					' Journals already flagged are skipped and not counted. The bar is not
					' incremented for them, and the label shows i + 1, so the count can jump.
					If typJournal.IsDistributed = 0 Then
						' dtmMinDate starts at the Date default of 1/1/0001, so this keeps the
						' latest JournalDate seen among the journals that get distributed.
						If dtmMinDate < typJournal.JournalDate Then dtmMinDate = typJournal.JournalDate
						cmdColl = GetDistribution(lDocumentRefTypeID, lDistributionHeaderID, lGLPeriodID, typJournal, typConnection)

						strCombinedSQL = ""
						For lCurrD As Integer = 0 To cmdColl.Length - 1
							' Only positive amounts go into the header total. For example, details
							' of +250 and -250 add 250, not 0.
							If cmdColl(lCurrD).Amount > 0 Then decTotalDistribution += cmdColl(lCurrD).Amount
							strCombinedSQL &= clsDistributionDetailFunction.GetSQL_Insert_FMS_DistributionDetail(cmdColl(lCurrD), typConnection) & vbNewLine
						Next
						' Each journal's detail inserts and its flag update are sent as one batch,
						' so a journal is flagged in the same call that writes its details.
						strCombinedSQL &= clsDebtorJournal.GetSQL_UpdateJournalDistributedFlag(lDebtorJournalID, YesNoType.Yes, typConnection) & vbNewLine & vbNewLine
						bResult = typConnection.dbcConnector.ExecTransaction(strCombinedSQL)

						' The first failing journal stops the loop; the steps after it are skipped
						' and the transaction is rolled back below.
						If bResult = False Then Exit For

						lCount += 1

						prgProgress.Increment(1)
						lblProgress.Text = i + 1 & " / " & dtlTable.Rows.Count
						Application.DoEvents()
					End If
				Next
			End If
			' lGLPeriodID holds the period of the last row read, including a skipped one. If the
			' loop never ran it is 0.
			typGL_Calendar = clsGL_Calendar.GetFMS_GL_Calendar(lGLPeriodID, typConnection)
			' Clamps the header date into the period. If nothing was distributed, dtmMinDate is
			' still 1/1/0001, which is before PeriodStartDate, so the start date is used. A
			' journal dated after PeriodEndDate is also replaced by PeriodStartDate.
			If dtmMinDate < typGL_Calendar.PeriodStartDate Or dtmMinDate > typGL_Calendar.PeriodEndDate Then dtmMinDate = typGL_Calendar.PeriodStartDate


			If bResult Then
				' Must run after every detail insert, because the journal detail is built from the
				' distribution rows stored under this header ID.
				strCombinedSQL = clsJournalDetail.GetSQL_SaveJournalDetailFromDistribution(lDistributionHeaderID, typConnection) & vbNewLine & vbNewLine
				bResult = typConnection.dbcConnector.ExecTransaction(strCombinedSQL)
			End If

			If bResult Then
				' Runs last, so the total sums every journal that was processed.
				strCombinedSQL = clsJournalHeader.GetSQL_UpdateAmountAndDate(decTotalDistribution, lDistributionHeaderID, dtmMinDate, lGLPeriodID, typConnection) & vbNewLine & vbNewLine
				bResult = typConnection.dbcConnector.ExecTransaction(strCombinedSQL)
			End If

			If bResult Then
				' When nothing was distributed, the empty header is discarded by a rollback, but
				' bResult stays True and no error is shown.
				If lCount > 0 Then
					bResult = typConnection.dbcConnector.CommitTransaction()
				Else
					typConnection.dbcConnector.RollbackTransaction()
				End If
			End If

			If bResult = False Then
				' Reports the connector's last error, not an exception, because the failing step
				' returned False rather than throwing.
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			' Exceptions rethrown by GetDebtorJournal or GetDistribution land here, so the whole
			' batch is undone. bResult keeps whatever value it had when the exception was thrown.
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function
	Public Function GenerateDistributions(dtlTable As DataTable, ByRef lstPreviewJournalIDs As List(Of Long), prgProgress As ProgressBar, lblProgress As Label, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean Implements IGLDistributionsInterface.GenerateDistributions
		' Same steps as the overload above, but drives a standard WinForms ProgressBar and Label.
		Dim bResult As Boolean
		Try
			If dtlTable.Rows.Count = 0 Then Return True
			Dim i As Integer = 0
			Dim lGLPeriodID As Long = 0
			Dim lDebtorJournalID As Long = 0
			Dim typGL_Calendar As New LANTAVIA.Entities.cls_FMS_GL_Calendar
			Dim typJournal As LANTAVIA.Entities.cls_FMS_DebtorJournal
			Dim cmdColl As LANTAVIA.Entities.cls_FMS_DistributionDetail()
			Dim strCombinedSQL As String = ""
			Dim typJournalHeader As LANTAVIA.Entities.cls_FMS_JournalHeader
			Dim lDocumentRefTypeID As Long
			Dim lDistributionHeaderID As Long
			Dim decTotalDistribution As Decimal = 0
			Dim lCount As Long = 0
			Dim dtmMinDate As Date = Nothing

			prgProgress.Value = 0
			prgProgress.Maximum = dtlTable.Rows.Count
			prgProgress.Visible = True
			lblProgress.Visible = True
			lblProgress.Text = "0 / " & dtlTable.Rows.Count
			Application.DoEvents()

			lDistributionHeaderID = 0
			lDocumentRefTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.Financials, eDocumentReferenceType.Debtor_Journal, SearchParam_SortByTypes.Description)
			bResult = typConnection.dbcConnector.BeginTransaction()

			typJournalHeader = GetJournalHeader(typConnection)
			' The header check is skipped if BeginTransaction failed, but the header is still
			' built.
			If bResult Then bResult = typJournalHeader.JournalTypeID > 0

			If bResult Then
				strCombinedSQL = clsJournalHeader.GetSQL_Insert_FMS_JournalHeader(typJournalHeader, True, typConnection) & vbNewLine & vbNewLine
				bResult = typConnection.dbcConnector.ExecTransaction(strCombinedSQL)
				lDistributionHeaderID = typConnection.dbcConnector.Identity
			End If

			' Once bResult is False, the loop, the journal-detail step and the header update are
			' all skipped, and only the rollback and error report run.
			If lDistributionHeaderID < 1 Then bResult = False

			lstPreviewJournalIDs.Add(lDistributionHeaderID)

			If bResult Then
				For i = 0 To dtlTable.Rows.Count - 1
					lDebtorJournalID = CType(dtlTable.Rows(i)("ID"), Long)
					typJournal = GetDebtorJournal(lDebtorJournalID, typConnection)

					lGLPeriodID = typJournal.GLPeriodID
					If typJournal.IsDistributed = 0 Then
						If dtmMinDate < typJournal.JournalDate Then dtmMinDate = typJournal.JournalDate
						cmdColl = GetDistribution(lDocumentRefTypeID, lDistributionHeaderID, lGLPeriodID, typJournal, typConnection)

						strCombinedSQL = ""
						For lCurrD As Integer = 0 To cmdColl.Length - 1
							If cmdColl(lCurrD).Amount > 0 Then decTotalDistribution += cmdColl(lCurrD).Amount
							strCombinedSQL &= clsDistributionDetailFunction.GetSQL_Insert_FMS_DistributionDetail(cmdColl(lCurrD), typConnection) & vbNewLine
						Next
						' Passing YesNoType.Yes marks the journal so that a later run skips it at
						' the IsDistributed check.
						strCombinedSQL &= clsDebtorJournal.GetSQL_UpdateJournalDistributedFlag(lDebtorJournalID, YesNoType.Yes, typConnection) & vbNewLine & vbNewLine
						bResult = typConnection.dbcConnector.ExecTransaction(strCombinedSQL)

						If bResult = False Then Exit For

						lCount += 1

						prgProgress.Increment(1)
						lblProgress.Text = i + 1 & " / " & dtlTable.Rows.Count
						Application.DoEvents()
					End If
				Next
			End If

			' The calendar is read even after a failure, because the date clamp runs whatever the
			' result of the earlier steps.
			typGL_Calendar = clsGL_Calendar.GetFMS_GL_Calendar(lGLPeriodID, typConnection)
			If dtmMinDate < typGL_Calendar.PeriodStartDate Or dtmMinDate > typGL_Calendar.PeriodEndDate Then dtmMinDate = typGL_Calendar.PeriodStartDate

			If bResult Then
				strCombinedSQL = clsJournalDetail.GetSQL_SaveJournalDetailFromDistribution(lDistributionHeaderID, typConnection) & vbNewLine & vbNewLine
				bResult = typConnection.dbcConnector.ExecTransaction(strCombinedSQL)
			End If

			If bResult Then
				strCombinedSQL = clsJournalHeader.GetSQL_UpdateAmountAndDate(decTotalDistribution, lDistributionHeaderID, dtmMinDate, lGLPeriodID, typConnection) & vbNewLine & vbNewLine
				bResult = typConnection.dbcConnector.ExecTransaction(strCombinedSQL)
			End If

			If bResult Then
				If lCount > 0 Then
					bResult = typConnection.dbcConnector.CommitTransaction()
				Else
					typConnection.dbcConnector.RollbackTransaction()
				End If
			End If

			If bResult = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function

	''' <summary>
	''' Same steps again for the LANTAVIA_DX progress bar. It has no Implements clause, so it is
	''' reachable only through this class, not through IGLDistributionsInterface.
	''' </summary>
	Public Function GenerateDistributions(dtlTable As DataTable, ByRef lstPreviewJournalIDs As List(Of Long), prgProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_ProgressBar, lblProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_Label, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		Dim bResult As Boolean
		Try
			If dtlTable.Rows.Count = 0 Then Return True
			Dim i As Integer = 0
			Dim lGLPeriodID As Long = 0
			Dim lDebtorJournalID As Long = 0
			Dim typGL_Calendar As New LANTAVIA.Entities.cls_FMS_GL_Calendar
			Dim typJournal As LANTAVIA.Entities.cls_FMS_DebtorJournal
			Dim cmdColl As LANTAVIA.Entities.cls_FMS_DistributionDetail()
			Dim strCombinedSQL As String = ""
			Dim typJournalHeader As LANTAVIA.Entities.cls_FMS_JournalHeader
			Dim lDocumentRefTypeID As Long
			Dim lDistributionHeaderID As Long
			Dim decTotalDistribution As Decimal = 0
			Dim lCount As Long = 0
			Dim dtmMinDate As Date = Nothing

			prgProgress.Value = 0
			prgProgress.Maximum = dtlTable.Rows.Count
			prgProgress.Visible = True
			lblProgress.Visible = True
			lblProgress.Text = "0 / " & dtlTable.Rows.Count
			Application.DoEvents()

			lDistributionHeaderID = 0
			lDocumentRefTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.Financials, eDocumentReferenceType.Debtor_Journal, SearchParam_SortByTypes.Description)
			bResult = typConnection.dbcConnector.BeginTransaction()

			typJournalHeader = GetJournalHeader(typConnection)
			If bResult Then bResult = typJournalHeader.JournalTypeID > 0

			If bResult Then
				strCombinedSQL = clsJournalHeader.GetSQL_Insert_FMS_JournalHeader(typJournalHeader, True, typConnection) & vbNewLine & vbNewLine
				bResult = typConnection.dbcConnector.ExecTransaction(strCombinedSQL)
				lDistributionHeaderID = typConnection.dbcConnector.Identity
			End If

			' A header that the insert did not create stops all later work.
			If lDistributionHeaderID < 1 Then bResult = False

			lstPreviewJournalIDs.Add(lDistributionHeaderID)

			If bResult Then
				For i = 0 To dtlTable.Rows.Count - 1
					lDebtorJournalID = CType(dtlTable.Rows(i)("ID"), Long)
					typJournal = GetDebtorJournal(lDebtorJournalID, typConnection)

					lGLPeriodID = typJournal.GLPeriodID
					' Distribution is all-or-nothing per run: the journals handled before a
					' failure are rolled back too, because none of them is committed separately.
					If typJournal.IsDistributed = 0 Then
						If dtmMinDate < typJournal.JournalDate Then dtmMinDate = typJournal.JournalDate
						cmdColl = GetDistribution(lDocumentRefTypeID, lDistributionHeaderID, lGLPeriodID, typJournal, typConnection)

						strCombinedSQL = ""
						For lCurrD As Integer = 0 To cmdColl.Length - 1
							If cmdColl(lCurrD).Amount > 0 Then decTotalDistribution += cmdColl(lCurrD).Amount
							strCombinedSQL &= clsDistributionDetailFunction.GetSQL_Insert_FMS_DistributionDetail(cmdColl(lCurrD), typConnection) & vbNewLine
						Next
						strCombinedSQL &= clsDebtorJournal.GetSQL_UpdateJournalDistributedFlag(lDebtorJournalID, YesNoType.Yes, typConnection) & vbNewLine & vbNewLine
						bResult = typConnection.dbcConnector.ExecTransaction(strCombinedSQL)

						If bResult = False Then Exit For

						lCount += 1

						prgProgress.Increment(1)
						lblProgress.Text = i + 1 & " / " & dtlTable.Rows.Count
						Application.DoEvents()
					End If
				Next
			End If
			typGL_Calendar = clsGL_Calendar.GetFMS_GL_Calendar(lGLPeriodID, typConnection)
			If dtmMinDate < typGL_Calendar.PeriodStartDate Or dtmMinDate > typGL_Calendar.PeriodEndDate Then dtmMinDate = typGL_Calendar.PeriodStartDate


			If bResult Then
				strCombinedSQL = clsJournalDetail.GetSQL_SaveJournalDetailFromDistribution(lDistributionHeaderID, typConnection) & vbNewLine & vbNewLine
				bResult = typConnection.dbcConnector.ExecTransaction(strCombinedSQL)
			End If

			If bResult Then
				strCombinedSQL = clsJournalHeader.GetSQL_UpdateAmountAndDate(decTotalDistribution, lDistributionHeaderID, dtmMinDate, lGLPeriodID, typConnection) & vbNewLine & vbNewLine
				bResult = typConnection.dbcConnector.ExecTransaction(strCombinedSQL)
			End If

			' Commit happens only here, after the header, details, flags, journal detail and
			' totals have all succeeded.
			If bResult Then
				If lCount > 0 Then
					bResult = typConnection.dbcConnector.CommitTransaction()
				Else
					typConnection.dbcConnector.RollbackTransaction()
				End If
			End If

			If bResult = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function

	''' <summary>
	''' This function returns a journal header object with default values
	''' </summary>
	Private Shared Function GetJournalHeader(typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_FMS_JournalHeader
		' Returned as built so far when any lookup fails, which leaves JournalTypeID at 0 for the
		' caller to check.
		Dim typJournalHeader As New LANTAVIA.Entities.cls_FMS_JournalHeader()
		Try
			Dim typPeriod As New LANTAVIA.Entities.cls_FMS_GL_Calendar
			Dim lJournalTypeID As Long
			Dim lJournalReviewProcessStatusID As Long

			' Finds the GL period that contains the current time, using the debtors status field.
			' With no such period the blank header is returned.
			If clsGL_CalendarFunction.GetGLPeriodID(Now, typPeriod, True, typConnection, eGLPeriodStatusField.Debtors) = False Then Return typJournalHeader

			lJournalTypeID = typConnection.prmParameters.GetParamID("JOURNAL_TYPE", SearchParam_Types.Financials, eJournalType.DebtorsJournal, SearchParam_SortByTypes.Description)
			If lJournalTypeID < 1 Then Return typJournalHeader
			' Headers are created already in the approved review status, with the current user as
			' both creator and approver.
			lJournalReviewProcessStatusID = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", SearchParam_Types.Financials, eJournalReviewProcessStatus.Approved, SearchParam_SortByTypes.Description)
			If lJournalReviewProcessStatusID < 1 Then Return typJournalHeader

			typJournalHeader.Active = YesNoType.Yes
			typJournalHeader.CreatedByID = typConnection.chlHandler.UserID
			typJournalHeader.CreatedDate = Now
			typJournalHeader.ApprovedByID = typConnection.chlHandler.UserID
			' Copies CreatedDate instead of calling Now again, so the created and approved times
			' are identical.
			typJournalHeader.ApprovedDate = typJournalHeader.CreatedDate
			typJournalHeader.JournalDate = Now
			typJournalHeader.GL_PeriodID = typPeriod.ID
			' The description is taken from the journal type parameter record, so it matches the
			' debtors journal type's own description.
			typJournalHeader.JournalDescription = typConnection.prmParameters.GetParamClass("JOURNAL_TYPE", lJournalTypeID).Description
			typJournalHeader.JournalTypeID = lJournalTypeID
			typJournalHeader.ReviewProcessStatusID = lJournalReviewProcessStatusID
		Catch ex As Exception
			' Errors are reported, not rethrown; the header returned may then be partly filled,
			' and JournalTypeID may still be 0.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typJournalHeader
	End Function

	''' <summary>
	''' On an exception this reports the error and passes it on to the caller.
	''' </summary>
	Private Shared Function GetDebtorJournal(lDebtorJournalID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_FMS_DebtorJournal
		Dim typDebtorJournal As New LANTAVIA.Entities.cls_FMS_DebtorJournal
		Try
			Dim strSQL As String = ""
			' The numeric ID is appended directly into the WHERE clause.
			strSQL = clsDebtorJournal.GetSQL_FMS_DebtorJournal(typConnection, " WHERE ID = " & lDebtorJournalID)
			' Index 0 takes the first row of the result.
			typDebtorJournal = clsDebtorJournal.Populate_FMS_DebtorJournal(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)
			' The GL distributions are loaded into the journal's JournalDistributions, which
			' GetDistribution then turns into detail rows.
			Dim vwDistributions As DataView = clsDebtorJournalDistribution.GetGLDistributions(typDebtorJournal, False, gcsiClient, typConnection)
			clsDebtorJournalDistribution.PopulateDistributions(typDebtorJournal, vwDistributions, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Throw
		End Try
		Return typDebtorJournal
	End Function

	''' <summary>
	''' Builds one unsaved distribution detail for each of the journal's distributions. Each detail
	''' carries the header ID, document type and period given by the caller, plus the journal's date
	''' and ID.
	''' </summary>
	Private Shared Function GetDistribution(lDocTypeID As Long, lHeaderID As Long, lGLPeriodID As Long, typJournal As LANTAVIA.Entities.cls_FMS_DebtorJournal, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_FMS_DistributionDetail()
		Dim typDistributionDetail As LANTAVIA.Entities.cls_FMS_DistributionDetail
		' Starts as an empty array. An exception before the ReDim is passed on to the
		' caller.
		Dim cmdColl(-1) As LANTAVIA.Entities.cls_FMS_DistributionDetail
		Try
			' One distribution detail per debtor journal distribution. If an exception stops
			' the loop, it is passed on into the caller's Catch.
			ReDim cmdColl(typJournal.JournalDistributions.Length - 1)
			For lCurrD As Integer = 0 To typJournal.JournalDistributions.Length - 1
				Dim typDist As LANTAVIA.Entities.cls_FMS_DebtorJournalDist = typJournal.JournalDistributions(lCurrD)
				typDistributionDetail = New LANTAVIA.Entities.cls_FMS_DistributionDetail
				' The detail is stored in the array before its fields are set. Both refer to the
				' same object, so the assignments below appear in the returned array.
				cmdColl(lCurrD) = typDistributionDetail
				typDistributionDetail.Amount = typDist.Amount
				typDistributionDetail.DocumentDate = typJournal.JournalDate
				typDistributionDetail.DocumentRefID = typJournal.ID
				typDistributionDetail.DocumentTypeID = lDocTypeID
				typDistributionDetail.GL_AccountID = typDist.GL_AccountID
				typDistributionDetail.GL_LocationID = typDist.GL_LocationID
				' Uses the period passed in, which the caller takes from the journal, not from the
				' distribution.
				typDistributionDetail.GL_PeriodID = lGLPeriodID
				' ID 0 marks a new row for the insert SQL built by the caller.
				typDistributionDetail.ID = 0
				typDistributionDetail.JournalHeaderID = lHeaderID
				typDistributionDetail.CurrencyID = typDist.CurrencyID
				' The journal's exchange rate is copied only when the distribution has a currency
				' set; otherwise the property keeps its default.
				If typDist.CurrencyID > 0 Then typDistributionDetail.ExchangeRate = typJournal.ExchangeRate
			Next
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Throw
		End Try
		Return cmdColl
	End Function

	''' <summary>
	''' This function cancels the journal
	''' </summary>
	Public Shared Function CancelJournal(typJournal As LANTAVIA.Entities.cls_FMS_JournalHeader, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		Dim bResult As Boolean
		Try
			Dim strSQL As String = ""

			' Reads the distinct debtor journal IDs that this header's distribution details came
			' from.
			strSQL = " SELECT Distinct DocumentRefID FROM FMS_DistributionDetail "
			strSQL &= " WHERE JournalHeaderID = " & typJournal.ID
			Dim dtsJournal As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			' With no rows, the error is reported and the function exits, returning False.
			If typConnection.dbcConnector.DatasetIsEmpty(dtsJournal) = TriState.True Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Exit Function
			End If

			strSQL = ""
			Dim lDebtorJournalID As Long
			For i As Integer = 0 To dtsJournal.Tables(0).Rows.Count - 1
				lDebtorJournalID = CType(dtsJournal.Tables(0).Rows(i)("DocumentRefID"), Long)
				' Clears the flag that GenerateDistributions set with Yes. Only the journal flags
				' are changed here; the header and detail rows are not.
				strSQL &= clsDebtorJournal.GetSQL_UpdateJournalDistributedFlag(lDebtorJournalID, YesNoType.No, typConnection) & vbNewLine & vbNewLine
			Next

			' All flag updates are sent in a single ExecTransaction call.
			bResult = typConnection.dbcConnector.ExecTransaction(strSQL)

			If bResult = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bResult
	End Function

End Class
