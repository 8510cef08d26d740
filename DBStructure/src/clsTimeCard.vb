' Loads, builds SQL for and saves manufacturing time cards, and also creates them automatically
' from batch card completions. Every statement is built by string concatenation and run through
' typConnection.dbcConnector, and errors go to typConnection.chlHandler.Err_Handler instead of
' being thrown. Reading goes GetSQL_MFG_TimeCard → GetDataSet → Populate_MFG_TimeCard, and writing
' goes through SaveMFG_TimeCard(s), which picks the delete, update or insert builder.
' ReconcileBatchCards walks each active work centre's preferred shifts day by day into
' ReconcileShiftBatchTimeCards. That method first subtracts hours an earlier run recorded in
' update detail rows, then splits staff hours across batches by their share of completion
' durations. SetTotalLabourCost and GetBatchCardHours total the stored hours.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports DBConnector
Imports CentralHandlerLibrary
Imports CommonLibrary

''' <summary>
''' Has only Shared members and keeps no state of its own; everything it needs arrives through the
''' IConnectionVars argument.
''' </summary>
Public Class clsTimeCard

#Region "clsMFG_TimeCard functions"

#Region "Populate MFG_TimeCard Function"

	''' <summary>
	''' Copies row lRow of the first table into a new card. When the dataset has no rows, the blank
	''' card comes back with ID 0, which callers such as ReconcileShiftBatchTimeCards treat as "not
	''' found". bIncludeNonDBFields needs the joined columns that GetSQL_MFG_TimeCard adds
	''' (EmployeeNo, JobNumber, BatchNumber, WorkCentreCode, IsAutoManaged). The loaders in this
	''' class never set it, so those underscore fields keep their defaults there.
	''' </summary>
	Public Shared Function Populate_MFG_TimeCard(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0, Optional ByVal bIncludeNonDBFields As Boolean = False) As cls_MFG_TimeCard

		Dim typMFG_TimeCard As New cls_MFG_TimeCard

		Try
			Dim lErrType As TrueFalseErrorType

			' Only the False result reads a row. True (no rows) falls through and returns the
			' blank card, and Error_Occurred reports the connector's stored exception.
			lErrType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			If lErrType <> TrueFalseErrorType.Error_Occurred Then

				If lErrType = TrueFalseErrorType.False Then

					With dtsDataset.Tables(0).Rows(lRow)
						' CLng and CInt throw on DBNull, so a NULL in any of these columns lands
						' in the Catch. The card is then returned holding only the fields set
						' before that column.
						typMFG_TimeCard.ID = CLng(.Item("ID"))
						typMFG_TimeCard.JobID = CLng(.Item("JobID"))
						typMFG_TimeCard.EmployeeID = CLng(.Item("EmployeeID"))
						typMFG_TimeCard.WorkCentreID = CLng(.Item("WorkCentreID"))
						' Nullable dates are assigned only when present; otherwise the card's
						' default value is kept.
						If Not IsDBNull(.Item("TimeCardDate")) Then typMFG_TimeCard.TimeCardDate = CDate(.Item("TimeCardDate"))
						' Val of ToString turns a DBNull (empty text) into 0 instead of throwing,
						' so missing hours read as zero.
						typMFG_TimeCard.NormalHours = Val(.Item("NormalHours").ToString)
						typMFG_TimeCard.TimeHalfHours = Val(.Item("TimeHalfHours").ToString)
						typMFG_TimeCard.DoubleHours = Val(.Item("DoubleHours").ToString)
						typMFG_TimeCard.UpdatedFlag = CInt(.Item("UpdatedFlag"))
						typMFG_TimeCard.BatchCardID = CLng(.Item("BatchCardID"))
						typMFG_TimeCard.ShiftID = CLng(.Item("ShiftID"))
						typMFG_TimeCard.WorkedFullShiftFlag = CInt(.Item("WorkedFullShiftFlag"))
						If Not IsDBNull(.Item("DateCreated")) Then typMFG_TimeCard.DateCreated = CDate(.Item("DateCreated"))
						typMFG_TimeCard.CreatedByID = CLng(.Item("CreatedByID"))
						If Not IsDBNull(.Item("DateUpdated")) Then typMFG_TimeCard.DateUpdated = CDate(.Item("DateUpdated"))
						typMFG_TimeCard.UpdatedByID = CLng(.Item("UpdatedByID"))
						If bIncludeNonDBFields Then
							typMFG_TimeCard._EmployeeNo = .Item("EmployeeNo").ToString
							typMFG_TimeCard._JobNumber = .Item("JobNumber").ToString
							typMFG_TimeCard._BatchNumber = .Item("BatchNumber").ToString
							typMFG_TimeCard._WorkCentreCode = .Item("WorkCentreCode").ToString
							' IsAutoManaged arrives as the 1 or 0 produced by the CASE in
							' GetSQL_MFG_TimeCard. CBool accepts that numeric text and gives True
							' when an update detail row links to the card.
							typMFG_TimeCard._IsAutoManaged = CBool(.Item("IsAutoManaged").ToString)
						End If
					End With

				End If
			Else
				' Reports the connector's stored exception; the blank card is still returned.
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typMFG_TimeCard

	End Function

#End Region

#Region "GetSQL_Insert_MFG_TimeCard function"

	''' <summary>
	''' Builds an INSERT for a new card. ID is not in the column list, so the table supplies it, and
	''' SaveMFG_TimeCard reads it back through dbcConnector.Identity afterwards.
	''' </summary>
	Public Shared Function GetSQL_Insert_MFG_TimeCard(ByVal typMFG_TimeCard As cls_MFG_TimeCard, ByVal typConnection As IConnectionVars) As String

		Dim sSQLStr As String

		sSQLStr = ""
		Try
			With typMFG_TimeCard

				sSQLStr = " INSERT INTO [MFG_TimeCard] "
				sSQLStr &= " ( "
				sSQLStr &= "  [JobID] "
				sSQLStr &= ", [EmployeeID] "
				sSQLStr &= ", [WorkCentreID] "
				sSQLStr &= ", [TimeCardDate] "
				sSQLStr &= ", [NormalHours] "
				sSQLStr &= ", [TimeHalfHours] "
				sSQLStr &= ", [DoubleHours] "
				sSQLStr &= ", [UpdatedFlag] "
				sSQLStr &= ", [BatchCardID] "
				sSQLStr &= ", [ShiftID] "
				sSQLStr &= ", [WorkedFullShiftFlag] "
				sSQLStr &= ", [DateCreated] "
				sSQLStr &= ", [CreatedByID] "
				sSQLStr &= ", [DateUpdated] "
				sSQLStr &= ", [UpdatedByID] "

				sSQLStr &= " ) "
				sSQLStr &= " VALUES "
				sSQLStr &= " ( "
				' IDs and flags are concatenated with their default string conversion, while dates
				' go through Date2SQL.
				sSQLStr &= "  " & .JobID
				sSQLStr &= ", " & .EmployeeID
				sSQLStr &= ", " & .WorkCentreID
				sSQLStr &= ", " & typConnection.dbcConnector.Date2SQL(.TimeCardDate)
				' Hours use the invariant culture, so the decimal separator is always a point. For
				' example, 7.5 stays "7.5" even where the local culture would write "7,5".
				sSQLStr &= ", " & .NormalHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQLStr &= ", " & .TimeHalfHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQLStr &= ", " & .DoubleHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQLStr &= ", " & .UpdatedFlag
				sSQLStr &= ", " & .BatchCardID
				sSQLStr &= ", " & .ShiftID
				sSQLStr &= ", " & .WorkedFullShiftFlag
				' The creation stamp and creator come from the server clock and the logged-in
				' user, not from the card's DateCreated and CreatedByID.
				sSQLStr &= ", GETDATE() "
				sSQLStr &= ", " & typConnection.chlHandler.UserID
				sSQLStr &= ", " & typConnection.dbcConnector.Date2SQL(.DateUpdated)
				sSQLStr &= ", " & .UpdatedByID
				sSQLStr &= " ) "

			End With

		Catch ex As Exception
			' On any failure the returned text becomes a call to LogCriticalError naming this
			' method, so the caller executes that instead of a half-built statement.
			sSQLStr = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQLStr

	End Function

#End Region

#Region "GetSQL_Update_MFG_TimeCard function"

	''' <summary>
	''' Builds an UPDATE that rewrites every column of the row whose ID matches the card.
	''' DateCreated and CreatedByID are written back from the object, so the card should come from
	''' Populate_MFG_TimeCard (directly or through a loader) to keep its original creation stamp.
	''' </summary>
	Public Shared Function GetSQL_Update_MFG_TimeCard(ByVal typMFG_TimeCard As cls_MFG_TimeCard, ByVal typConnection As IConnectionVars) As String

		Dim sSQLStr As String

		sSQLStr = ""
		Try
			With typMFG_TimeCard

				sSQLStr = " UPDATE [MFG_TimeCard] "
				sSQLStr &= " SET "
				sSQLStr &= "  [JobID] = " & .JobID
				sSQLStr &= ", [EmployeeID] = " & .EmployeeID
				sSQLStr &= ", [WorkCentreID] = " & .WorkCentreID
				sSQLStr &= ", [TimeCardDate] = " & typConnection.dbcConnector.Date2SQL(.TimeCardDate)
				sSQLStr &= ", [NormalHours] = " & .NormalHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQLStr &= ", [TimeHalfHours] = " & .TimeHalfHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQLStr &= ", [DoubleHours] = " & .DoubleHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQLStr &= ", [UpdatedFlag] = " & .UpdatedFlag
				sSQLStr &= ", [BatchCardID] = " & .BatchCardID
				sSQLStr &= ", [ShiftID] = " & .ShiftID
				sSQLStr &= ", [WorkedFullShiftFlag] = " & .WorkedFullShiftFlag
				sSQLStr &= ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
				sSQLStr &= ", [CreatedByID] = " & .CreatedByID
				' The update stamp uses the server clock and the current user, whatever the card's
				' DateUpdated and UpdatedByID hold.
				sSQLStr &= ", [DateUpdated] = GETDATE() "
				sSQLStr &= ", [UpdatedByID] = " & typConnection.chlHandler.UserID

				sSQLStr &= " WHERE "
				sSQLStr &= " [ID] "
				sSQLStr &= " = "
				sSQLStr &= .ID

			End With

		Catch ex As Exception
			sSQLStr = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQLStr

	End Function

#End Region

#Region "GetSQL_Delete_MFG_TimeCard function"

	''' <summary>
	''' Returns two statements separated by a newline: the card delete, then the removal of update
	''' detail rows that reference the card. SaveMFG_TimeCard passes both to a single
	''' ExecTransaction call inside its transaction.
	''' </summary>
	Public Shared Function GetSQL_Delete_MFG_TimeCard(ByVal typMFG_TimeCard As cls_MFG_TimeCard, ByVal typConnection As IConnectionVars) As String

		Dim sSQLStr As String

		sSQLStr = ""

		Try

			sSQLStr = " DELETE [MFG_TimeCard] "
			sSQLStr &= " WHERE "
			sSQLStr &= " [ID] = " & typMFG_TimeCard.ID & vbNewLine
			sSQLStr &= " DELETE FROM [VALLATRO_TSTimeCardUpdateDetail] WHERE MFG_TimeCardID = " & typMFG_TimeCard.ID & vbNewLine
		Catch ex As Exception
			sSQLStr = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQLStr

	End Function

#End Region

#Region "SQL MFG_TimeCard function"

	''' <summary>
	''' Builds the card query as a derived table aliased MFG_TimeCard and appends sCondition after
	''' it. The outer alias reuses the table name, so conditions can use plain or
	''' MFG_TimeCard-qualified names, including computed columns such as JobNumber, ShiftCode or
	''' IsAutoManaged. sCondition is appended verbatim, so it must start with its own keyword
	''' (WHERE, ORDER BY). An empty condition returns every card.
	''' </summary>
	Public Shared Function GetSQL_MFG_TimeCard(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

		Dim sSQLStr As String

		sSQLStr = ""
		Try

			sSQLStr = " SELECT " & vbNewLine
			sSQLStr &= " * " & vbNewLine
			sSQLStr &= " FROM " & vbNewLine
			sSQLStr &= " ( " & vbNewLine
			sSQLStr &= " SELECT "
			sSQLStr &= "  [MFG_TimeCard].[ID] "
			sSQLStr &= ", [MFG_TimeCard].[JobID] "
			sSQLStr &= ", [MFG_TimeCard].[EmployeeID] "
			sSQLStr &= ", [MFG_TimeCard].[WorkCentreID] "
			sSQLStr &= ", [MFG_TimeCard].[TimeCardDate] "
			sSQLStr &= ", [MFG_TimeCard].[NormalHours] "
			sSQLStr &= ", [MFG_TimeCard].[TimeHalfHours] "
			sSQLStr &= ", [MFG_TimeCard].[DoubleHours] "
			sSQLStr &= ", [MFG_TimeCard].[UpdatedFlag] "
			sSQLStr &= ", [MFG_TimeCard].[BatchCardID] "
			sSQLStr &= ", [MFG_TimeCard].[ShiftID] "
			sSQLStr &= ", [MFG_TimeCard].[WorkedFullShiftFlag] "
			sSQLStr &= ", [MFG_TimeCard].[DateCreated] "
			sSQLStr &= ", [MFG_TimeCard].[CreatedByID] "
			sSQLStr &= ", [MFG_TimeCard].[DateUpdated] "
			sSQLStr &= ", [MFG_TimeCard].[UpdatedByID] "

			' Language-dependent names come from GetSQL_MLField. They pair with the _ML joins
			' below, which are limited to sysInfo.CurrentLanguageID.
			sSQLStr &= "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "EmployeeNo", "Employee", "Employee_ML", "EmployeeNo")
			sSQLStr &= "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Name", "Employee", "Employee_ML", "Name")
			sSQLStr &= "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "MFG_WorkCentre", "MFG_WorkCentre_ML", "WorkCentreCode")
			sSQLStr &= "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "MFG_WorkCentre", "MFG_WorkCentre_ML", "WorkCentreDesc")
			sSQLStr &= ", MFG_Job.JobNumber"
			sSQLStr &= ", VALLATRO_BatchCard.BatchNumber "
			sSQLStr &= "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "YesNo", "YesNo_ML", "UpdatedDesc")
			sSQLStr &= ", Shift.Code AS ShiftCode"
			sSQLStr &= ", Shift.Name AS ShiftDesc"
			' A card counts as auto-managed when any update detail row points at it, that is, when
			' a reconciliation run has booked hours onto it.
			sSQLStr &= ", ISNULL(TCUD.ID,0) AS TSTimeCardUpdateDetailID"
			sSQLStr &= ", CASE WHEN ISNULL(TCUD.ID,0)>0 THEN 1 ELSE 0 END AS IsAutoManaged" & vbNewLine
			sSQLStr &= ", CASE WHEN ISNULL(TCUD.ID,0)>0 THEN 'Yes' ELSE '' END AS AutoManagedText" & vbNewLine

			sSQLStr &= " FROM [MFG_TimeCard] " & vbNewLine
			' All joins are LEFT JOINs, so a card with a missing employee, work centre, job, batch
			' or shift still appears, with NULLs in the looked-up columns.
			sSQLStr &= " LEFT JOIN MFG_WorkCentre ON MFG_WorkCentre.ID = [MFG_TimeCard].WorkCentreID "
			sSQLStr &= " LEFT JOIN MFG_WorkCentre_ML ON (MFG_WorkCentre_ML.WorkCentreID = MFG_WorkCentre.ID "
			sSQLStr &= " AND MFG_WorkCentre_ML.LanguageID = " & sysInfo.CurrentLanguageID & ")"
			sSQLStr &= " LEFT JOIN Employee ON Employee.ID = MFG_TimeCard.EmployeeID "
			sSQLStr &= " LEFT JOIN Employee_ML ON (Employee_ML.EmployeeID = Employee.ID "
			sSQLStr &= " AND Employee_ML.LanguageID = " & sysInfo.CurrentLanguageID & " )"
			sSQLStr &= " LEFT JOIN MFG_Job ON MFG_Job.ID = MFG_TimeCard.JobID "
			sSQLStr &= " LEFT JOIN VALLATRO_BatchCard ON VALLATRO_BatchCard.ID = MFG_TimeCard.BatchCardID "
			' UpdatedFlag is described through the YESNO parameter rows, matched on Numfield1.
			sSQLStr &= " LEFT JOIN Param As YesNo ON (MFG_TimeCard.UpdatedFlag = YesNo.Numfield1 AND YesNo.Param = " & typConnection.dbcConnector.Str2SQL("YESNO") & ") "
			sSQLStr &= " LEFT JOIN Param_ML As YesNo_ML ON (YesNo.ID = YesNo_ML.ParamID AND YesNo_ML.LanguageID = " & sysInfo.CurrentLanguageID & " ) "
			sSQLStr &= " LEFT JOIN Shift ON Shift.ID = MFG_TimeCard.ShiftID " & vbNewLine
			sSQLStr &= " LEFT JOIN VALLATRO_TSTimeCardUpdateDetail TCUD ON TCUD.MFG_TimeCardID = MFG_TimeCard.ID  " & vbNewLine

			sSQLStr &= " ) AS MFG_TimeCard " & vbNewLine

			'..and add any selection conditions
			sSQLStr &= sCondition

		Catch ex As Exception
			sSQLStr = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQLStr

	End Function

#End Region

#Region "GetMFG_TimeCards function"

	''' <summary>
	''' Runs the card query with sSearchClause and turns each returned row into a card, in row
	''' order. An error leaves the list holding whatever rows were added before it.
	''' </summary>
	Public Shared Function GetMFG_TimeCards(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_MFG_TimeCard)

		Dim lstTypMFG_TimeCards As New List(Of cls_MFG_TimeCard)

		Try
			Dim sSQLStr As String
			Dim datTimeCards As DataSet

			sSQLStr = ""
			sSQLStr = GetSQL_MFG_TimeCard(typConnection, sSearchClause)
			datTimeCards = typConnection.dbcConnector.GetDataSet(sSQLStr)

			Dim typMFG_TimeCard As cls_MFG_TimeCard
			Dim lRow As Integer

			With datTimeCards
				' An empty result gives Rows.Count = 0, so the loop body never runs and an empty
				' list is returned.
				For lRow = 0 To .Tables(0).Rows.Count - 1
					typMFG_TimeCard = Populate_MFG_TimeCard(datTimeCards, typConnection, lRow)
					lstTypMFG_TimeCards.Add(typMFG_TimeCard)
				Next
			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return lstTypMFG_TimeCards

	End Function

	''' <summary>
	''' Looks up one card by its ID through the clause overload; an unknown ID yields a blank card
	''' with ID 0.
	''' </summary>
	Public Shared Function GetMFG_TimeCard(ByVal lMFG_TimeCardID As Long, ByVal typConnection As IConnectionVars) As cls_MFG_TimeCard

		Dim typMFG_TimeCard As New cls_MFG_TimeCard

		Try

			typMFG_TimeCard = GetMFG_TimeCard(" WHERE [ID] = " & lMFG_TimeCardID, typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typMFG_TimeCard

	End Function

	''' <summary>
	''' Uses only the first row of the result. A clause matching several cards returns the first in
	''' the query's order and ignores the rest.
	''' </summary>
	Public Shared Function GetMFG_TimeCard(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_MFG_TimeCard

		Dim typMFG_TimeCard As New cls_MFG_TimeCard

		Try
			Dim sSQLStr As String
			Dim datMFG_TimeCard As DataSet

			sSQLStr = ""
			sSQLStr = GetSQL_MFG_TimeCard(typConnection, sSearchClause)
			datMFG_TimeCard = typConnection.dbcConnector.GetDataSet(sSQLStr)

			typMFG_TimeCard = Populate_MFG_TimeCard(datMFG_TimeCard, typConnection, 0)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typMFG_TimeCard

	End Function

#End Region

	''' <summary>
	''' Gets the set of time card lines for a given batch card, midnight datecode 
	''' and work centre
	''' </summary>
	''' <param name="typConnection"></param>
	''' <param name="sCondition"></param>
	''' <returns></returns>
	Public Shared Function GetTimeCardLines(ByVal typConnection As IConnectionVars,
										   Optional ByVal sCondition As String = "") As DataSet
		' Returns the card query result as a raw DataSet, with the extra joined columns, after
		' gcmlFunction.SetDefault has been applied to it.
		Dim datDataSet As DataSet
		Try
			Dim sSQLStr As String = ""

			' With no condition, the filter on ID 0 keeps the full column layout while selecting
			' only cards with ID 0. The unqualified-or-qualified name works because of the outer
			' MFG_TimeCard alias.
			If sCondition = "" Then sCondition = "WHERE MFG_TimeCard.ID = 0"
			sSQLStr = GetSQL_MFG_TimeCard(typConnection, sCondition)
			datDataSet = typConnection.dbcConnector.GetDataSet(sSQLStr)

			Dim lErrType As TrueFalseErrorType
			lErrType = typConnection.dbcConnector.DatasetIsEmpty(datDataSet)
			If lErrType <> TrueFalseErrorType.Error_Occurred Then
				gcmlFunction.SetDefault(datDataSet, "")
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If


		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return datDataSet

	End Function

#Region "Reconcile Batch Cards function"

	''' <summary>
	''' Brings time cards up to date for every active work centre and each of its preferred shifts.
	''' For each pair it restarts at the ShiftStartDate of the newest update header matching that
	''' work centre (or 0) and that shift (or 0). It then reconciles one day at a time up to, but
	''' not including, the current server day. It always returns True; failures go to the error
	''' handler.
	''' </summary>
	Public Shared Function ReconcileBatchCards(ByVal typConnection As IConnectionVars) As Boolean

		ReconcileBatchCards = True

		Try
			Dim dtTimeCardDate As Date
			Dim dtServerDate As Date
			Dim lstWorkCentres As New List(Of cls_MFG_WorkCentre)

			dtServerDate = clsCommonFunctions.GetServerDate(typConnection)

			' Only active work centres are reconciled; inactive ones keep whatever cards they
			' already have.
			lstWorkCentres = clsWorkCentre.GetMFG_AllWorkCentres(" WHERE Active = 1 ", typConnection)
			Dim lstShifts = clsShift.GetAllShifts(typConnection)

			clsCommonFunctions.DebugWriteline("Full Reconciliation starting..." & vbNewLine)

			For Each typWorkCentre In lstWorkCentres

				'Only do selected shifts for the work centre
				For Each typWorkCentreShift In typWorkCentre.PreferredShifts
					Dim bChangesMade As Boolean
					'repeat process for each day, starting forward from the first date when timecards were updated for a shift
					Dim typLastUpdatedCard As cls_VALLATRO_TSTimeCardUpdate
					' Headers with WorkCentreID or ShiftID 0 count for every work centre or shift,
					' and the DESC order makes the returned header the newest. Restarting on that
					' day reconciles it again. The reversal step in ReconcileShiftBatchTimeCards
					' first removes hours booked by an earlier finished run.
					typLastUpdatedCard = clsTSTimeCardUpdate.GetVALLATRO_TSTimeCardUpdate(" WHERE (WorkCentreID = 0 OR WorkCentreID = " & typWorkCentre.ID & " )" &
																		" AND (ShiftID = 0 OR ShiftID = " & typWorkCentreShift.ShiftID & " )" &
																		" ORDER BY ShiftStartDate DESC ", typConnection, 1)
					' With no header at all, a catch-all header (work centre 0, shift 0) dated
					' today is stored. The loop below then starts today and does nothing on this
					' run, and later runs start from it.
					If typLastUpdatedCard.ID = 0 Then
						typLastUpdatedCard.ShiftStartDate = clsCommonFunctions.GetServerDate(typConnection).Date
						typLastUpdatedCard.WorkCentreID = 0
						typLastUpdatedCard.ShiftID = 0
						typLastUpdatedCard.TimeCardsUpdatedFlag = YesNoType.No
						clsTSTimeCardUpdate.InsertVALLATRO_TSTimeCardUpdate(typLastUpdatedCard, typConnection)
					End If
					dtTimeCardDate = typLastUpdatedCard.ShiftStartDate

					' TimeSpan.Days counts whole days only. With the start at midnight three days
					' ago and the server at 09:00 today, the differences are 3, 2 and 1 days, so
					' those three days are reconciled. Today gives 0.375 days, so Days = 0 and the
					' loop stops.
					While dtServerDate.Subtract(dtTimeCardDate).Days > 0

						'reconcile completion totals for the shift start with time cards. Different methods
						'can be used to do this depending on how much non-VALLATRO work centre time is wanted to be
						'recorded 
						ReconcileShiftBatchTimeCards(dtTimeCardDate, typWorkCentre, typWorkCentreShift.ShiftID, False, typConnection, bChangesMade)
						' bChangesMade is set ByRef by the call above. It is True only when a card
						' was added or deleted; plain updates leave it False.
						If bChangesMade Then
							clsCommonFunctions.DebugWriteline("Finished for Date " & dtTimeCardDate.ToString & " WorkCentreID " & typWorkCentre.Code & " ShiftID " & typWorkCentreShift.ShiftID)
						End If
						dtTimeCardDate = dtTimeCardDate.AddDays(1)
					End While

				Next

			Next

			clsCommonFunctions.DebugWriteline("Full Reconciliation finished..." & vbNewLine)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

#End Region

#Region "Get Dataset Completion Times function"
	''' <summary>
	''' Gets the set of VALLATRO completions for a work centre and shift for a given date
	''' as a dataset
	''' </summary>
	''' <param name="dtShiftStart"></param>
	''' <param name="lWorkCentreID"></param>
	''' <param name="lShiftID"></param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	Private Shared Function GetDatasetCompletionTimes(ByVal dtShiftStart As Date,
													 ByVal lWorkCentreID As Long,
													 ByVal lShiftID As Long,
													 ByVal typConnection As IConnectionVars) _
													 As DataSet

		' Returns one row per completion for the given work centre and shift on the given
		' shift-start day. It excludes reversed completions, reversal entries (non-zero
		' ReverseCompletionID) and non-positive quantities. CompletedQty is converted to the
		' product's unit by dbo.ConvertToProductUOM, with NULL becoming 0.
		' GetRealisticBatchCardDurations relies on the ORDER BY (batch card, then completion time)
		' to detect batch changes and time gaps.
		Dim datReturnData As New DataSet

		Try
			Dim sSQLstr As String = String.Empty

			sSQLstr &= " DECLARE @ShiftStartDateOnly DATETIME" & vbNewLine
			' Only the date part of the shift start is used. DATEDIFF in days matches it against
			' the shift start that dbo.GetCompletionShiftDetails returns for each completion.
			sSQLstr &= " SET @ShiftStartDateOnly = " & typConnection.dbcConnector.Date2SQL(dtShiftStart.Date) & vbNewLine
			sSQLstr &= " SELECT " & vbNewLine
			sSQLstr &= "   BCC.WorkCentreID" & vbNewLine
			sSQLstr &= "   ,BCC.ShiftID" & vbNewLine
			sSQLstr &= "   ,BCC.BatchCardID" & vbNewLine
			sSQLstr &= "   ,BC.ProductID" & vbNewLine
			sSQLstr &= "   ,BC.BatchNumber " & vbNewLine
			sSQLstr &= "   ,BCC.CompletionDate " & vbNewLine
			sSQLstr &= "   ,ISNULL(dbo.ConvertToProductUOM(BCC.ProductID, BCC.UOMID, BCC.ActualQty),0) AS [CompletedQty] " & vbNewLine
			sSQLstr &= "   ,BCC.UOMID " & vbNewLine
			sSQLstr &= "   ,PFP.UnitsPerHour AS UnitsPerHour" & vbNewLine
			sSQLstr &= "   ,PFP.UnitsPerShift AS UnitsPerShift" & vbNewLine
			sSQLstr &= " FROM [VALLATRO_BatchCardCompletion] BCC" & vbNewLine
			sSQLstr &= " CROSS APPLY dbo.GetCompletionShiftDetails(BCC.CompletionDate, BCC.ShiftID) REPDATE " & vbNewLine
			sSQLstr &= " LEFT JOIN VALLATRO_BatchCard BC ON BC.ID = BCC.BatchCardID " & vbNewLine
			sSQLstr &= " LEFT JOIN VALLATRO_Formula F ON F.ID = BC.FormulaID " & vbNewLine
			sSQLstr &= " LEFT JOIN VALLATRO_Procedure P ON P.ID = BC.ProcedureID " & vbNewLine
			sSQLstr &= " LEFT JOIN VALLATRO_ProcedureFinProduct PFP ON (PFP.ProcedureID = BC.ProcedureID AND PFP.ProductID = BC.ProductID )" & vbNewLine
			sSQLstr &= " LEFT JOIN Shift S ON S.ID = BCC.ShiftID " & vbNewLine
			sSQLstr &= " WHERE " & vbNewLine
			sSQLstr &= "   BCC.IsReversed = 0 AND BCC.ReverseCompletionID = 0 AND BCC.ActualQty>0 " & vbNewLine
			sSQLstr &= "   AND BCC.WorkCentreID = " & lWorkCentreID.ToString & vbNewLine
			sSQLstr &= "   AND BCC.ShiftID = " & lShiftID.ToString & vbNewLine
			sSQLstr &= "   AND DATEDIFF(d,REPDATE.ShiftStartDateOnly,@ShiftStartDateOnly)=0 " & vbNewLine
			sSQLstr &= " ORDER BY BCC.BatchCardID, BCC.CompletionDate " & vbNewLine

			datReturnData = typConnection.dbcConnector.GetDataSet(sSQLstr)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return datReturnData

	End Function

#End Region

#Region "Get Datasets Completions Grouped function"
	''' <summary>
	''' Gets the set of VALLATRO completions for a work centre and shift for a given date
	''' as a dataset, grouped by batch and UOM
	''' </summary>
	''' <param name="dtShiftStart"></param>
	''' <param name="lWorkCentreID"></param>
	''' <param name="lShiftID"></param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	Private Shared Function GetDatasetCompletionsGrouped(ByVal dtShiftStart As Date,
														ByVal lWorkCentreID As Long,
														ByVal lShiftID As Long,
														ByVal typConnection As IConnectionVars) _
														As DataSet

		' Returns one row per batch card, product, batch number and UOM for the same completions
		' as GetDatasetCompletionTimes. Each row holds the count of completions and the raw summed
		' ActualQty in the completion's own UOM. MIN keeps the lowest rate if the rate join
		' returns several. ReconcileShiftBatchTimeCards uses this result to decide whether
		' completions exist and as input to the standardised method.
		Dim datReturnData As New DataSet

		Try
			Dim sSQLstr As String = String.Empty

			sSQLstr &= " DECLARE @ShiftStartDateOnly DATETIME" & vbNewLine
			sSQLstr &= " SET @ShiftStartDateOnly = " & typConnection.dbcConnector.Date2SQL(dtShiftStart.Date) & vbNewLine
			sSQLstr &= " SELECT " & vbNewLine
			sSQLstr &= "   COUNT(*) AS CountNumBCUOMCompletions " & vbNewLine
			sSQLstr &= "   ,BCC.WorkCentreID" & vbNewLine
			sSQLstr &= "   ,BCC.ShiftID" & vbNewLine
			sSQLstr &= "   ,BCC.BatchCardID" & vbNewLine
			sSQLstr &= "   ,BC.ProductID" & vbNewLine
			sSQLstr &= "   ,BC.BatchNumber " & vbNewLine
			sSQLstr &= "   ,SUM(BCC.ActualQty ) AS TotalActualQty" & vbNewLine
			sSQLstr &= "   ,BCC.UOMID " & vbNewLine
			sSQLstr &= "   ,MIN(PFP.UnitsPerHour ) AS UnitsPerHour" & vbNewLine
			sSQLstr &= "   ,MIN(PFP.UnitsPerShift ) AS UnitsPerShift" & vbNewLine
			sSQLstr &= " FROM [VALLATRO_BatchCardCompletion] BCC" & vbNewLine
			sSQLstr &= " CROSS APPLY dbo.GetCompletionShiftDetails(BCC.CompletionDate, BCC.ShiftID) REPDATE " & vbNewLine
			sSQLstr &= " LEFT JOIN VALLATRO_BatchCard BC ON BC.ID = BCC.BatchCardID " & vbNewLine
			sSQLstr &= " LEFT JOIN VALLATRO_Formula F ON F.ID = BC.FormulaID " & vbNewLine
			sSQLstr &= " LEFT JOIN VALLATRO_Procedure P ON P.ID = BC.ProcedureID " & vbNewLine
			sSQLstr &= " LEFT JOIN VALLATRO_ProcedureFinProduct PFP ON (PFP.ProcedureID = BC.ProcedureID AND PFP.ProductID = BC.ProductID )" & vbNewLine
			sSQLstr &= " LEFT JOIN Shift S ON S.ID = BCC.ShiftID " & vbNewLine
			sSQLstr &= " WHERE " & vbNewLine
			sSQLstr &= "   BCC.IsReversed = 0 AND BCC.ReverseCompletionID = 0 AND BCC.ActualQty>0 " & vbNewLine
			sSQLstr &= "   AND BCC.WorkCentreID = " & lWorkCentreID.ToString & vbNewLine
			sSQLstr &= "   AND BCC.ShiftID = " & lShiftID.ToString & vbNewLine
			sSQLstr &= "   AND DATEDIFF(d,REPDATE.ShiftStartDateOnly,@ShiftStartDateOnly)=0 " & vbNewLine
			sSQLstr &= " GROUP BY BCC.WorkCentreID, BCC.ShiftID, BCC.BatchCardID ,BC.ProductID, " &
				" BC.BatchNumber, BCC.UOMID  " & vbNewLine

			datReturnData = typConnection.dbcConnector.GetDataSet(sSQLstr)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return datReturnData

	End Function

#End Region

#Region "Reconcile Shift Batch Time Cards function"
	''' <summary>
	''' If any time cards have been updated to employees through the Time Sheet Master,
	''' then it tests if any VALLATRO completions have been undone or changed after the point where
	''' they were generated. If so, it reverses the amount of hours that should not have been incremented
	''' from the add time cards. It then finishes off generating hours
	''' </summary>
	''' <param name="dtShiftStart"></param>
	''' <param name="typWorkCentre"></param>
	''' <param name="typShift"></param>
	''' <param name="bIsInTransaction"></param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	Public Shared Function ReconcileShiftBatchTimeCards(ByVal dtShiftStart As Date,
														ByVal typWorkCentre As cls_MFG_WorkCentre,
														ByVal typShift As cls_Shift,
														ByVal bIsInTransaction As Boolean,
														ByVal typConnection As IConnectionVars,
														Optional ByRef bChangesMade As Boolean = False) _
														As Boolean

		' Rebuilds the automatic time cards of one work centre, shift and shift-start day. Step
		' one subtracts hours that a finished earlier run recorded in update detail rows, deleting
		' cards that drop to zero. Step two splits each staff record's attendance across the day's
		' batch cards by their share of completion durations. With no completions and non-specific
		' labour, it books the full attendance to a batch 0 card instead. Every hour added is
		' recorded in a detail row so the next run can undo it.
		Dim bResult As Boolean = False

		Try

			'Use an ephemeral shift since global shifts can be altered
			Dim dtsCompletions As DataSet
			Dim dchCompletions As DataSet
			Dim typEphemeralShift As cls_Shift = typShift.Clone
			Dim decTotalBatchCardQty As New SortedList(Of Long, Decimal)
			Dim decPercentageQty As New SortedList(Of Long, Decimal)
			Dim lstShiftStaffEmployees As List(Of cls_VALLATRO_BatchCardStaffEmployee)
			Dim typTimeCardUpdate As New cls_VALLATRO_TSTimeCardUpdate
			bChangesMade = False

			' This is the split method used when none is chosen; see the NotSet check further
			' down.
			Dim enmDefaultTimeCardAutoMethod As eTimeCardAutoMethod = eTimeCardAutoMethod.Realistic
			' Fills in the clone's actual times for dtShiftStart. Everything below keys off
			' typEphemeralShift.StartTime and its date rather than dtShiftStart itself.
			clsShift.SetShiftActualStartFinishTimes(typEphemeralShift, dtShiftStart, typConnection)

			'Find any manually updated ones first
			Dim lstTimeCards = GetMFG_TimeCards(" WHERE WorkCentreID = " & typWorkCentre.ID & " AND ShiftID = " & typEphemeralShift.ID &
													" AND DATEDIFF(d,[TimeCardDate]," & typConnection.dbcConnector.Date2SQL(typEphemeralShift.StartTime.Date) & ")=0 ", typConnection)
			' Reversal happens only when cards exist for the day and a header flagged Yes (a
			' finished earlier run) matches it. A header still flagged No is left alone.
			If lstTimeCards.Count > 0 Then
				typTimeCardUpdate = clsTSTimeCardUpdate.GetVALLATRO_TSTimeCardUpdate(" WHERE " &
																	" WorkCentreID = " & typWorkCentre.ID.ToString &
																	" AND ShiftID = " & typEphemeralShift.ID.ToString &
																	" AND DATEDIFF(d,ShiftStartDate," & typConnection.dbcConnector.Date2SQL(typEphemeralShift.StartTime) & ")=0 " &
																	" AND TimeCardsUpdatedFlag = " & Val(YesNoType.Yes), typConnection, 0)


				If typTimeCardUpdate.ID > 0 Then

					Dim typTimeCardUpdateDetail As cls_VALLATRO_TSTimeCardUpdateDetail

					For Each typTimeCard In lstTimeCards

						typTimeCardUpdateDetail = clsTSTimeCardUpdateDetail.GetVALLATRO_TSTimeCardUpdateDetail(" WHERE MFG_TimeCardID = " & typTimeCard.ID.ToString &
																						" AND VALLATRO_TSTimeCardUpdateID = " & typTimeCardUpdate.ID.ToString,
																							typConnection)

						' HoursAdded is the total this header booked onto the card, so subtracting
						' it leaves only hours entered by other means. For example, 6.0 hours with
						' 4.0 booked leaves 2.0 and the card is kept. With 6.0 booked the result
						' is 0 and the card is flagged for deletion.
						If typTimeCardUpdateDetail.ID > 0 Then
							typTimeCard.NormalHours -= typTimeCardUpdateDetail.HoursAdded
							' The detail row is deleted from the database at once, and its ID is
							' cleared in memory.
							clsTSTimeCardUpdateDetail.DeleteVALLATRO_TSTimeCardUpdateDetail(typTimeCardUpdateDetail, typConnection)
							typTimeCardUpdateDetail.ID = 0
							If typConnection.mlpProcessor.FormatNumber(typTimeCard.NormalHours, 2) <= 0.0 Then
								typTimeCard._IsDeleted = True
								clsCommonFunctions.DebugWriteline("Time Card deleted " & typTimeCard.EmployeeID & " for Date " & typTimeCard.TimeCardDate.ToString & " for BatchID " & typTimeCard.BatchCardID.ToString & " ShiftID " & typTimeCard.ShiftID.ToString)
								bChangesMade = True
							Else
								clsCommonFunctions.DebugWriteline("Time Card decremented " & typTimeCard.EmployeeID & " for Date " & typTimeCard.TimeCardDate.ToString & " for BatchID " & typTimeCard.BatchCardID.ToString & " ShiftID " & typTimeCard.ShiftID.ToString)
							End If
						End If

					Next

					' Saves every card of the day in one call. Flagged cards go through the delete
					' SQL, and the rest are updated with their reduced NormalHours; cards without
					' a detail row are rewritten unchanged. The completion step later overwrites
					' this result.
					bResult = SaveMFG_TimeCards(lstTimeCards, typConnection, bIsInTransaction)

				End If

			End If

			' Both datasets cover the same completions. The grouped one decides the branch below
			' and feeds the standardised method; the per-completion one feeds the realistic
			' method.
			dtsCompletions = GetDatasetCompletionsGrouped(typEphemeralShift.StartTime,
													typWorkCentre.ID,
													typEphemeralShift.ID, typConnection)

			dchCompletions = GetDatasetCompletionTimes(typEphemeralShift.StartTime,
													typWorkCentre.ID,
													typEphemeralShift.ID, typConnection)

			' Error_Occurred aborts with False. False means completions exist and hours are split
			' across batches. True means none exist and only non-specific labour is booked.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCompletions)
				Case TrueFalseErrorType.Error_Occurred
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					bResult = False
					Exit Function
				Case TrueFalseErrorType.False
					' The header is looked up again without the flag filter, so a header left
					' flagged No, or the one found during reversal, is reused instead of inserting
					' another.
					typTimeCardUpdate = clsTSTimeCardUpdate.GetVALLATRO_TSTimeCardUpdate(" WHERE " &
															" WorkCentreID = " & typWorkCentre.ID.ToString &
															" AND ShiftID = " & typEphemeralShift.ID.ToString &
															" AND DATEDIFF(d,ShiftStartDate," & typConnection.dbcConnector.Date2SQL(typEphemeralShift.StartTime) & ")=0 ",
															typConnection, 0)

					Dim enmTimeCardAutoMethod As eTimeCardAutoMethod
					' A NotSet method falls back to the default set at the start of this method.
					If enmTimeCardAutoMethod = eTimeCardAutoMethod.NotSet Then enmTimeCardAutoMethod = enmDefaultTimeCardAutoMethod
					'different methods using a different source of accounting data to split a shift's non-VALLATRO 
					'labour cost accurately.
					Select Case enmTimeCardAutoMethod
						Case eTimeCardAutoMethod.Standardised
							decTotalBatchCardQty = GetStandardisedBatchCardDurations(dtsCompletions.Tables(0).DefaultView, typConnection)

						Case eTimeCardAutoMethod.Realistic
							decTotalBatchCardQty = GetRealisticBatchCardDurations(dchCompletions.Tables(0).DefaultView, typConnection)

					End Select

					'Work out percentage usage of each batch
					decPercentageQty.Clear()
					' Only the proportions matter, so it makes no difference that the standardised
					' method returns hours and the realistic one minutes.
					Dim decTotalQty As Decimal = decTotalBatchCardQty.Sum(Function(x) x.Value)

					For Each typCompletion In decTotalBatchCardQty
						Dim decPercentage As Decimal
						' Each batch's share is a percentage. For example, durations of 30 and 90
						' give 25 and 75. A zero total splits the shift equally between batches.
						If decTotalQty = 0 Then decPercentage = 100.0 / decTotalBatchCardQty.Count Else decPercentage = Convert.ToDouble(typCompletion.Value / decTotalQty) * 100
						decPercentageQty.Add(typCompletion.Key, decPercentage)
					Next

					' Each staff record of the shift is combined with every batch in
					' decPercentageQty, so an employee gets one card per batch card for the day.
					lstShiftStaffEmployees = clsVALLATRO_BatchCardStaffEmployee.GetVALLATRO_BatchCardStaffEmployees(typEphemeralShift.StartTime, typWorkCentre.ID, typEphemeralShift.ID, typConnection)
					For Each typBatchCardStaffEmployee In lstShiftStaffEmployees
						For Each kvpPercentage In decPercentageQty
							'Try shift/date specific one
							Dim lstTimeCard = GetMFG_TimeCard(" WHERE WorkCentreID = " & typWorkCentre.ID &
														" AND ShiftID = " & typEphemeralShift.ID &
														" AND BatchCardID = " & kvpPercentage.Key &
														" AND EmployeeID = " & typBatchCardStaffEmployee.EmployeeID &
														" AND DATEDIFF(d,TimeCardDate," & typConnection.dbcConnector.Date2SQL(typEphemeralShift.StartTime.Date) & ")=0 ", typConnection)
							Dim lTimeCardID As Long = lstTimeCard.ID
							' Creates the header on the first booking when none exists for this
							' work centre, shift and day. It stays flagged No until all bookings
							' are written.
							If typTimeCardUpdate.ID = 0 Then
								typTimeCardUpdate.WorkCentreID = typWorkCentre.ID
								typTimeCardUpdate.ShiftID = typEphemeralShift.ID
								typTimeCardUpdate.ShiftStartDate = typEphemeralShift.StartTime
								typTimeCardUpdate.TimeCardsUpdatedFlag = YesNoType.No
								clsTSTimeCardUpdate.InsertVALLATRO_TSTimeCardUpdate(typTimeCardUpdate, typConnection)
							End If
							Dim checkTime As TimeSpan
							checkTime = typBatchCardStaffEmployee.EndDateTime.Subtract(typBatchCardStaffEmployee.StartDateTime)
							' Hours for this batch are the staff record's attended span times the
							' batch share. For example, a 06:00 to 14:00 span (8 hours) at 25
							' percent gives 2 hours.
							Dim realTime As Decimal = checkTime.TotalHours * Convert.ToDouble(kvpPercentage.Value / 100)

							lstTimeCard.NormalHours += realTime

							' A blank card (ID 0) receives its keys here; hours were already added
							' above. SaveMFG_TimeCard inserts it and stores the new identity in
							' lstTimeCard.ID, which the detail row below uses.
							If lstTimeCard.ID = 0 Or lstTimeCard.EmployeeID = 0 Then
								clsCommonFunctions.DebugWriteline("Time Card added for Employee ID " & typBatchCardStaffEmployee.EmployeeID & " for Date " & typEphemeralShift.StartTime.Date.ToString & " Batch ID " & kvpPercentage.Key.ToString & " ShiftID " & typEphemeralShift.ID.ToString)
								lstTimeCard.EmployeeID = typBatchCardStaffEmployee.EmployeeID
								lstTimeCard.BatchCardID = kvpPercentage.Key
								lstTimeCard.TimeCardDate = typEphemeralShift.StartTime.Date
								lstTimeCard.ShiftID = typEphemeralShift.ID
								lstTimeCard.WorkCentreID = typWorkCentre.ID
								SaveMFG_TimeCard(lstTimeCard, typConnection, bIsInTransaction)
								bChangesMade = True
							Else
								SaveMFG_TimeCard(lstTimeCard, typConnection, bIsInTransaction)
								clsCommonFunctions.DebugWriteline("Time Card UPDATED for Employee ID " & typBatchCardStaffEmployee.EmployeeID & " for Date " & typEphemeralShift.StartTime.Date.ToString & " Batch ID " & kvpPercentage.Key.ToString & " ShiftID " & typEphemeralShift.ID.ToString)
							End If

							Dim typTimeCardUpdateDetail As cls_VALLATRO_TSTimeCardUpdateDetail
							' There is one detail row per card and header. An existing row
							' accumulates realTime and a new one starts at it, so the reversal
							' step can subtract exactly the total added under this header.
							typTimeCardUpdateDetail = clsTSTimeCardUpdateDetail.GetVALLATRO_TSTimeCardUpdateDetail(" WHERE MFG_TimeCardID = " & lstTimeCard.ID.ToString &
																							" AND VALLATRO_TSTimeCardUpdateID = " & typTimeCardUpdate.ID.ToString,
																								typConnection)
							If typTimeCardUpdateDetail.ID = 0 Then
								typTimeCardUpdateDetail.MFG_TimeCardID = lstTimeCard.ID
								typTimeCardUpdateDetail.HoursAdded = realTime
								typTimeCardUpdateDetail.VALLATRO_TSTimeCardUpdateID = typTimeCardUpdate.ID
							Else
								typTimeCardUpdateDetail.HoursAdded += realTime
							End If
							If typTimeCardUpdateDetail.ID = 0 Then
								clsTSTimeCardUpdateDetail.InsertVALLATRO_TSTimeCardUpdateDetail(typTimeCardUpdateDetail, typConnection)
							Else
								clsTSTimeCardUpdateDetail.UpdateVALLATRO_TSTimeCardUpdateDetail(typTimeCardUpdateDetail, typConnection)
							End If

						Next

					Next

					' Flagging Yes marks this header's detail rows as a finished run, which the
					' reversal step may undo on the next reconciliation of this day.
					typTimeCardUpdate.TimeCardsUpdatedFlag = YesNoType.Yes
					clsTSTimeCardUpdate.UpdateVALLATRO_TSTimeCardUpdate(typTimeCardUpdate, typConnection)

					bResult = True

				Case TrueFalseErrorType.True
					' Without completions, hours are booked only for work centres with
					' non-specific labour, and they go to a card with batch card 0.
					If typWorkCentre._NonSpecificLabour = YesNoType.Yes Then
						lstShiftStaffEmployees = clsVALLATRO_BatchCardStaffEmployee.GetVALLATRO_BatchCardStaffEmployees(typEphemeralShift.StartTime, typWorkCentre.ID, typEphemeralShift.ID, typConnection)
						For Each typBatchCardStaffEmployee In lstShiftStaffEmployees
							'Try shift/date specific one
							Dim lstTimeCard = GetMFG_TimeCard(" WHERE WorkCentreID = " & typWorkCentre.ID &
														" AND ShiftID = " & typEphemeralShift.ID &
														" AND BatchCardID = 0 " &
														" AND EmployeeID = " & typBatchCardStaffEmployee.EmployeeID &
														" AND DATEDIFF(d,[TimeCardDate]," & typConnection.dbcConnector.Date2SQL(typEphemeralShift.StartTime.Date) & ")=0 ", typConnection)
							Dim lTimeCardID As Long = lstTimeCard.ID
							If typTimeCardUpdate.ID = 0 Then
								typTimeCardUpdate.WorkCentreID = typWorkCentre.ID
								typTimeCardUpdate.ShiftID = typEphemeralShift.ID
								typTimeCardUpdate.ShiftStartDate = typEphemeralShift.StartTime
								typTimeCardUpdate.TimeCardsUpdatedFlag = YesNoType.No
								clsTSTimeCardUpdate.InsertVALLATRO_TSTimeCardUpdate(typTimeCardUpdate, typConnection)
							End If
							Dim checkTime As TimeSpan
							checkTime = typBatchCardStaffEmployee.EndDateTime.Subtract(typBatchCardStaffEmployee.StartDateTime)
							' The whole attended span is booked, for example 8 hours for a 06:00
							' to 14:00 record, because there are no batch shares to split by.
							Dim realTime As Decimal = checkTime.TotalHours

							lstTimeCard.NormalHours += realTime

							If lstTimeCard.ID = 0 Or lstTimeCard.EmployeeID = 0 Then
								clsCommonFunctions.DebugWriteline("NSL: Time Card added for Employee ID " & typBatchCardStaffEmployee.EmployeeID & " for Date " & typEphemeralShift.StartTime.Date.ToString & " Batch ID 0  ShiftID " & typEphemeralShift.ID.ToString)
								lstTimeCard.EmployeeID = typBatchCardStaffEmployee.EmployeeID
								lstTimeCard.BatchCardID = 0
								lstTimeCard.TimeCardDate = typEphemeralShift.StartTime.Date
								lstTimeCard.ShiftID = typEphemeralShift.ID
								lstTimeCard.WorkCentreID = typWorkCentre.ID
								SaveMFG_TimeCard(lstTimeCard, typConnection, bIsInTransaction)
								bChangesMade = True
							Else
								SaveMFG_TimeCard(lstTimeCard, typConnection, bIsInTransaction)
								clsCommonFunctions.DebugWriteline("NSL: Time Card UPDATED for Employee ID " & typBatchCardStaffEmployee.EmployeeID & " for Date " & typEphemeralShift.StartTime.Date.ToString & " Batch ID 0 ShiftID " & typEphemeralShift.ID.ToString)
							End If

							Dim typTimeCardUpdateDetail As cls_VALLATRO_TSTimeCardUpdateDetail
							typTimeCardUpdateDetail = clsTSTimeCardUpdateDetail.GetVALLATRO_TSTimeCardUpdateDetail(" WHERE MFG_TimeCardID = " & lstTimeCard.ID.ToString &
																							" AND VALLATRO_TSTimeCardUpdateID = " & typTimeCardUpdate.ID.ToString,
																								typConnection)
							If typTimeCardUpdateDetail.ID = 0 Then
								typTimeCardUpdateDetail.MFG_TimeCardID = lstTimeCard.ID
								typTimeCardUpdateDetail.HoursAdded = realTime
								typTimeCardUpdateDetail.VALLATRO_TSTimeCardUpdateID = typTimeCardUpdate.ID
							Else
								typTimeCardUpdateDetail.HoursAdded += realTime
							End If
							If typTimeCardUpdateDetail.ID = 0 Then
								clsTSTimeCardUpdateDetail.InsertVALLATRO_TSTimeCardUpdateDetail(typTimeCardUpdateDetail, typConnection)
							Else
								clsTSTimeCardUpdateDetail.UpdateVALLATRO_TSTimeCardUpdateDetail(typTimeCardUpdateDetail, typConnection)
							End If

						Next

						typTimeCardUpdate.TimeCardsUpdatedFlag = YesNoType.Yes
						clsTSTimeCardUpdate.UpdateVALLATRO_TSTimeCardUpdate(typTimeCardUpdate, typConnection)

						bResult = True

					Else

						' With no completions and no non-specific labour, nothing is booked, and
						' any reversal done above still stands.
						bResult = True

					End If
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult

	End Function

	''' <summary>
	''' Estimates each batch's time in hours from the grouped completions. The summed quantity,
	''' converted by clsUnitOfMeasure.GetStockOnHandUOMQty, is divided by the procedure's
	''' UnitsPerHour and added up per batch card across UOM rows. For example, 600 units at 200 per
	''' hour gives 3 hours. Rows with zero quantity or no positive rate are skipped, so such a batch
	''' gets no key and no share of labour.
	''' </summary>
	Public Shared Function GetStandardisedBatchCardDurations(ByVal dtvCompletions As DataView,
														   ByVal typConnection As IConnectionVars) As SortedList(Of Long, Decimal)
		Dim decBatchCardDurations As New SortedList(Of Long, Decimal)

		Try
			decBatchCardDurations.Clear()

			'Step 1 Create Assessment of Completions for each Hour of the shift for each Batchcard AND
			'       Add up total liquid completed during the shift for each batch
			For Each drvCompletion As DataRowView In dtvCompletions
				Dim decQtyPerHour As Decimal
				Dim decCompletedQty As Decimal = drvCompletion("TotalActualQty")
				If decCompletedQty > 0 Then
					If Val(drvCompletion("UnitsPerHour").ToString) > 0 Then
						' The converted quantity over the hourly rate gives hours, and several UOM
						' rows of one batch add into the same key.
						decQtyPerHour = clsUnitOfMeasure.GetStockOnHandUOMQty(drvCompletion("ProductID"), drvCompletion("UOMID"), decCompletedQty, typConnection) / drvCompletion("UnitsPerHour")

						If decBatchCardDurations.ContainsKey(drvCompletion("BatchCardID")) Then
							decBatchCardDurations(drvCompletion("BatchCardID")) += decQtyPerHour
						Else
							decBatchCardDurations.Add(drvCompletion("BatchCardID"), decQtyPerHour)
						End If
					End If

				End If

			Next

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return decBatchCardDurations
	End Function

	''' <summary>
	''' Estimates each batch's time in minutes from the per-completion rows, which must be ordered
	''' by batch card and completion time. Within a batch, the gaps between consecutive completions
	''' are summed, and the first completion's time is extrapolated when the batch closes. For
	''' example, 100, 50 and 50 units at 08:00, 09:00 and 10:00 give 60 + 60 = 120 minutes. The
	''' first 100 units then add 100 / 100 × 120 = 120, for 240 minutes.
	''' </summary>
	Public Shared Function GetRealisticBatchCardDurations(ByVal dtvCompletions As DataView,
														  ByVal typConnection As IConnectionVars) As SortedList(Of Long, Decimal)

		Dim decBatchCardDurations As New SortedList(Of Long, Decimal)

		' decTimeDependentQty holds the current batch's first completion quantity, and
		' decLastCompletedQty the sum of its later ones. Their ratio scales the measured duration
		' when the batch closes.
		Dim decCurrentDuration As Decimal = 0.0
		Dim decLastCompletedQty As Decimal = 0.0
		Dim decTimeDependentQty As Decimal = 0.0
		Dim dtLastCompletion As Date
		Dim lLastBatchCardID As Long
		Dim bOnFirstRow As Boolean = True
		Dim decCurrentOtherCompletionsSloshQty As Decimal
		Dim dtCompletionTime As Date

		Dim decUnitsPerHour As Decimal
		Try

			decBatchCardDurations.Clear()

			For Each drvCompletion As DataRowView In dtvCompletions
				' True when the batch card changes from the previous row. lLastBatchCardID starts
				' at 0, which equals Nothing for Long, so the first row never counts as a change.
				Dim blnCompletedEarlier As Boolean = CBool(lLastBatchCardID <> Nothing AndAlso
							lLastBatchCardID <> drvCompletion("BatchCardID"))

				dtCompletionTime = CDate(drvCompletion("CompletionDate"))
				Dim tspCheck As TimeSpan = dtCompletionTime.Subtract(dtLastCompletion)

				' Closes the previous batch before starting the new one. A batch with a single
				' completion has no measured gap, so its time comes from the rate: quantity /
				' UnitsPerHour × 60 minutes. For example, 300 units at 150 per hour adds 120
				' minutes, and a zero rate adds nothing.
				If blnCompletedEarlier Then
					If decLastCompletedQty = 0 Then
						If decUnitsPerHour = 0 Then
							decCurrentOtherCompletionsSloshQty = 0
						Else
							decCurrentOtherCompletionsSloshQty = (decTimeDependentQty / decUnitsPerHour) * 60
						End If
						decBatchCardDurations(lLastBatchCardID) += decCurrentOtherCompletionsSloshQty
					Else
						' With later completions present, the first quantity is timed at the
						' batch's measured pace so far.
						decCurrentOtherCompletionsSloshQty = (decTimeDependentQty / decLastCompletedQty) * decBatchCardDurations(lLastBatchCardID)
						decBatchCardDurations(lLastBatchCardID) += decCurrentOtherCompletionsSloshQty
					End If
					bOnFirstRow = True
				End If

				' The first row of a batch contributes 0 minutes and seeds decTimeDependentQty.
				' tspCheck is ignored here because it spans back into the previous batch.
				If bOnFirstRow Or blnCompletedEarlier Then
					'Fresh completion
					decCurrentDuration = 0
					decLastCompletedQty = 0
					decTimeDependentQty = CDec(drvCompletion("CompletedQty"))
				Else
					'Continuing completion
					decCurrentDuration = tspCheck.TotalMinutes
					decLastCompletedQty += drvCompletion("CompletedQty")
				End If

				' The key is created with the first row's 0 minutes, so the closing step always
				' finds it to add to.
				If decBatchCardDurations.Keys.Contains(drvCompletion("BatchCardID")) Then
					decBatchCardDurations(drvCompletion("BatchCardID")) += decCurrentDuration
				Else
					decBatchCardDurations.Add(drvCompletion("BatchCardID"), decCurrentDuration)
				End If

				dtLastCompletion = CDate(drvCompletion("CompletionDate"))
				lLastBatchCardID = CLng(drvCompletion("BatchCardID"))
				' Kept for this batch's closing estimate, including the final batch after the loop.
				decUnitsPerHour = gcmlFunction.GetValue(drvCompletion("UnitsPerHour").ToString, 6)

				bOnFirstRow = False
			Next

			' The last batch has no following row to close it, so it is closed here the same way.
			' Rows come in ascending batch order and SortedList keeps keys ascending, so Last is
			' the batch processed last.
			If decLastCompletedQty > 0 Then
				decCurrentOtherCompletionsSloshQty = (decTimeDependentQty / decLastCompletedQty) * decBatchCardDurations.Last.Value
				decBatchCardDurations(decBatchCardDurations.Last.Key) += decCurrentOtherCompletionsSloshQty
			Else
				If decUnitsPerHour = 0 Then
					decCurrentOtherCompletionsSloshQty = 0
				Else
					decCurrentOtherCompletionsSloshQty = (decTimeDependentQty / decUnitsPerHour) * 60
				End If
				decBatchCardDurations(lLastBatchCardID) += decCurrentOtherCompletionsSloshQty
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return decBatchCardDurations

	End Function
	''' <summary>
	''' If any time cards have been updated to employees through the Time Sheet Master,
	''' then it tests if any VALLATRO completions have been undone or changed after the point where
	''' they were generated. If so, it reverses the amount of hours that should not have been incremented
	''' from the add time cards. It then finishes off generating hours
	''' </summary>
	''' <param name="dtShiftStart"></param>
	''' <param name="lWorkCentreID"></param>
	''' <param name="lShiftID"></param>
	''' <param name="bIsInTransaction"></param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	Public Shared Function ReconcileShiftBatchTimeCards(ByVal dtShiftStart As Date,
														ByVal lWorkCentreID As Long,
														ByVal lShiftID As Long,
														ByVal bIsInTransaction As Boolean,
														ByVal typConnection As IConnectionVars,
														Optional ByRef bChangesMade As Boolean = False) _
														As Boolean

		' Resolves both IDs to objects and delegates to the object overload.
		Dim bResult As Boolean = False

		Try
			Dim typWorkCentre As cls_MFG_WorkCentre
			typWorkCentre = clsWorkCentre.GetMFG_WorkCentre(lWorkCentreID, typConnection)
			Dim typShift As cls_Shift
			typShift = clsShift.GetShift(lShiftID, typConnection)
			bResult = ReconcileShiftBatchTimeCards(dtShiftStart, typWorkCentre, typShift, bIsInTransaction, typConnection, bChangesMade)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult

	End Function
	''' <summary>
	''' If any time cards have been updated to employees through the Time Sheet Master,
	''' then it tests if any VALLATRO completions have been undone or changed after the point where
	''' they were generated. If so, it reverses the amount of hours that should not have been incremented
	''' from the add time cards. It then finishes off generating hours
	''' </summary>
	''' <param name="dtShiftStart"></param>
	''' <param name="lWorkCentreID"></param>
	''' <param name="typShift"></param>
	''' <param name="bIsInTransaction"></param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	Public Shared Function ReconcileShiftBatchTimeCards(ByVal dtShiftStart As Date,
														ByVal lWorkCentreID As Long,
														ByVal typShift As cls_Shift,
														ByVal bIsInTransaction As Boolean,
														ByVal typConnection As IConnectionVars,
														Optional ByRef bChangesMade As Boolean = False) _
														As Boolean

		' Resolves only the work centre ID. The shift object is passed through and cloned by the
		' main overload.
		Dim bResult As Boolean = False

		Try
			Dim typWorkCentre As cls_MFG_WorkCentre
			typWorkCentre = clsWorkCentre.GetMFG_WorkCentre(lWorkCentreID, typConnection)
			bResult = ReconcileShiftBatchTimeCards(dtShiftStart, typWorkCentre, typShift, bIsInTransaction, typConnection, bChangesMade)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult

	End Function
	''' <summary>
	''' If any time cards have been updated to employees through the Time Sheet Master,
	''' then it tests if any VALLATRO completions have been undone or changed after the point where
	''' they were generated. If so, it reverses the amount of hours that should not have been incremented
	''' from the add time cards. It then finishes off generating hours
	''' </summary>
	''' <param name="dtShiftStart"></param>
	''' <param name="typWorkCentre"></param>
	''' <param name="lShiftID"></param>
	''' <param name="bIsInTransaction"></param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	Public Shared Function ReconcileShiftBatchTimeCards(ByVal dtShiftStart As Date,
														ByVal typWorkCentre As cls_MFG_WorkCentre,
														ByVal lShiftID As Long,
														ByVal bIsInTransaction As Boolean,
														ByVal typConnection As IConnectionVars,
														Optional ByRef bChangesMade As Boolean = False) _
														As Boolean

		' Resolves only the shift ID; this is the overload ReconcileBatchCards calls.
		Dim bResult As Boolean = False

		Try

			Dim typShift As cls_Shift
			typShift = clsShift.GetShift(lShiftID, typConnection)
			bResult = ReconcileShiftBatchTimeCards(dtShiftStart, typWorkCentre, typShift, bIsInTransaction, typConnection, bChangesMade)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult

	End Function

#End Region

#Region "Save MFG_TimeCard function"
	''' <summary>
	''' Saves a (one and only one) TimeCard record
	''' </summary>
	''' <param name="typTimeCard"></param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	Public Shared Function SaveMFG_TimeCard(ByVal typTimeCard As cls_MFG_TimeCard, ByVal typConnection As IConnectionVars, Optional bIsWithinTxn As Boolean = False) As Boolean

		' Saves a card as a delete when _IsDeleted is set, otherwise as an update when ID > 0, or
		' else as an insert. With bIsWithinTxn the caller owns the transaction, and this call
		' neither begins nor commits it; otherwise it begins and commits its own. The result stays
		' False (Nothing) when its own transaction cannot be started.
		SaveMFG_TimeCard = Nothing
		Dim bOCalledTxn As Boolean = False

		Try
			Dim sSQLStr As String
			sSQLStr = ""

			'**begin transaction**
			If bIsWithinTxn Then
				bOCalledTxn = False
			Else
				bOCalledTxn = CBool(typConnection.dbcConnector.BeginTransaction)
				If Not bOCalledTxn Then
					Exit Function
				End If
			End If

			' Deletion takes precedence over update or insert.
			If typTimeCard._IsDeleted Then
				sSQLStr = GetSQL_Delete_MFG_TimeCard(typTimeCard, typConnection)
			Else
				If typTimeCard.ID > 0 Then
					sSQLStr = GetSQL_Update_MFG_TimeCard(typTimeCard, typConnection)
				Else
					sSQLStr = GetSQL_Insert_MFG_TimeCard(typTimeCard, typConnection)
				End If
			End If

			' A delete runs both statements from GetSQL_Delete_MFG_TimeCard in this single call.
			SaveMFG_TimeCard = typConnection.dbcConnector.ExecTransaction(sSQLStr)
			'**end transaction**
			If Not bIsWithinTxn Then
				If SaveMFG_TimeCard Then SaveMFG_TimeCard = typConnection.dbcConnector.CommitTransaction
			End If

			' Any failure, including a failed commit, rolls back the connector's transaction here,
			' whether or not this call began it, and then reports the stored error.
			If Not SaveMFG_TimeCard Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			Else
				' A newly inserted card takes the identity value, so callers can link rows to it
				' straight after the save.
				If typTimeCard.ID = 0 Then
					typTimeCard.ID = typConnection.dbcConnector.Identity
				End If
			End If

		Catch ex As Exception
			If bOCalledTxn Then typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function
	''' <summary>
	''' Saves a list of TimeCard records
	''' </summary>
	''' <param name="lstTimeCards"></param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	Public Shared Function SaveMFG_TimeCards(ByVal lstTimeCards As List(Of cls_MFG_TimeCard), ByVal typConnection As IConnectionVars, Optional bIsWithinTxn As Boolean = False) As Boolean

		' Saves the cards one by one in a single transaction, stopping at the first failure. An
		' empty list returns True without touching the database.
		SaveMFG_TimeCards = Nothing
		Dim bOCalledTxn As Boolean = False

		Try
			If lstTimeCards.Count = 0 Then Exit Try

			'**begin transaction**
			If bIsWithinTxn Then
				bOCalledTxn = False
			Else
				bOCalledTxn = CBool(typConnection.dbcConnector.BeginTransaction)
				If Not bOCalledTxn Then
					Exit Try
				End If
			End If

			For Each typTimeCard In lstTimeCards
				' Passing True when either the caller or this method owns the transaction stops
				' each single save from committing on its own.
				SaveMFG_TimeCards = SaveMFG_TimeCard(typTimeCard, typConnection, bIsWithinTxn Or bOCalledTxn)
				If Not SaveMFG_TimeCards Then Exit For
			Next

			'**end transaction**
			If Not bIsWithinTxn Then
				' Commits only a transaction this method began.
				If SaveMFG_TimeCards Then SaveMFG_TimeCards = typConnection.dbcConnector.CommitTransaction
			End If

			If Not SaveMFG_TimeCards And lstTimeCards.Count > 0 Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			If bOCalledTxn Then typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		' The Or clause makes an empty list, which skipped everything above, count as success.
		Return SaveMFG_TimeCards Or lstTimeCards.Count = 0

	End Function

#End Region

#Region "Set Total Labour Cost function"

	''' <summary>
	''' Wrapper with a different argument order around the overload that takes the connection first.
	''' </summary>
	Public Shared Function SetTotalLabourCost(ByVal lJobID As Long, ByVal lBatchCardID As Long, ByRef decTotalLabourCost As Decimal, ByRef decTotalOverheadCost As Decimal, ByVal typConnection As IConnectionVars) As Boolean

		SetTotalLabourCost = False
		Try
			SetTotalLabourCost = SetTotalLabourCost(typConnection, lJobID, lBatchCardID, decTotalLabourCost, decTotalOverheadCost)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Adds the labour and overhead cost of the time cards for a job (when lJobID &gt; 0), or else
	''' for a batch card, to the ByRef totals. Callers therefore start the totals at zero, or use
	''' this to accumulate. Returns True only when the query ran and returned a row.
	''' </summary>
	Public Shared Function SetTotalLabourCost(ByVal typConnection As IConnectionVars, ByVal lJobID As Long, ByVal lBatchCardID As Long, ByRef decTotalLabourCost As Decimal, ByRef decTotalOverheadCost As Decimal) As Boolean

		SetTotalLabourCost = False

		Try
			With typConnection
				Dim chlHandler As Handler = CType(.chlHandler, Handler)
				Dim dbcConnector As IDatabaseInterface = .dbcConnector
				Dim datDataSet As DataSet
				Dim sSQLStr As String = ""
				Dim lUseOverhead As Long
				Dim dvlWorkCentreDefault As New clsDefaultValueVar(typConnection, "WORK_CENTRE")

				' The WORK_CENTRE default USE_OVERHEAD_RATE is compared with the numeric Yes
				' value. @UseOverheadPercentage becomes 1 when they differ and 0 when they match,
				' and only 1 produces an overhead amount.
				lUseOverhead = CLng(Val(dvlWorkCentreDefault.GetValue("USE_OVERHEAD_RATE", EnumReturnValue.Value)))

				sSQLStr &= " DECLARE @UseOverheadPercentage AS INT "
				If lUseOverhead <> clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.NumField1) Then
					sSQLStr &= " SET @UseOverheadPercentage = " & 1
				Else
					sSQLStr &= " SET @UseOverheadPercentage = " & 0
				End If

				sSQLStr &= " SELECT"
				sSQLStr &= " 	  SUM(TotalLabourCost) As TotalLabourCost"
				sSQLStr &= " 	, SUM(TotalOverheadCost) As TotalOverheadCost"
				sSQLStr &= " FROM"
				sSQLStr &= " ("
				sSQLStr &= " 	SELECT"
				sSQLStr &= " 		 SUM"
				sSQLStr &= " 		 ("
				' EmployeeType.Numfield1 is used as the hourly rate, with time-and-a-half at 1.5
				' and double hours at 2. For example, 8 normal, 2 time-half and 1 double hour at
				' rate 20 cost 160 + 60 + 40 = 260. With OverheadPerc 15 the overhead is 39.
				sSQLStr &= " 			 (TimeCard.NormalHours * EmployeeType.Numfield1) "
				sSQLStr &= " 			 +"
				sSQLStr &= " 			 ((TimeCard.TimeHalfHours * EmployeeType.Numfield1) * 1.5) "
				sSQLStr &= " 			 +"
				sSQLStr &= " 			 ((TimeCard.DoubleHours * EmployeeType.Numfield1) * 2)	 "
				sSQLStr &= " 		 ) As TotalLabourCost"
				sSQLStr &= " 		 , "
				sSQLStr &= " 		 CASE WHEN @UseOverheadPercentage = " & 1 & " THEN"
				sSQLStr &= " 			 SUM"
				sSQLStr &= " 			 ("
				sSQLStr &= " 				 (TimeCard.NormalHours * EmployeeType.Numfield1) "
				sSQLStr &= " 				 +"
				sSQLStr &= " 				 ((TimeCard.TimeHalfHours * EmployeeType.Numfield1) * 1.5) "
				sSQLStr &= " 				 +"
				sSQLStr &= " 				 ((TimeCard.DoubleHours * EmployeeType.Numfield1) * 2)	 "
				sSQLStr &= " 			 ) * (WorkCentre.OverheadPerc / 100) "
				sSQLStr &= " 		 ELSE"
				sSQLStr &= " 			 0	"
				sSQLStr &= " 		 END As TotalOverheadCost"
				sSQLStr &= " 	FROM"
				sSQLStr &= " 		MFG_TimeCard As TimeCard"
				' INNER JOINs drop cards whose employee, employee type or work centre is missing,
				' so their hours are not costed.
				sSQLStr &= " 		INNER JOIN Employee ON TimeCard.EmployeeID = Employee.ID"
				sSQLStr &= " 		INNER JOIN Param AS EmployeeType ON Employee.EmployeeTypeID = EmployeeType.ID"
				sSQLStr &= " 		INNER JOIN MFG_WorkCentre AS WorkCentre ON TimeCard.WorkCentreID = WorkCentre.ID"
				sSQLStr &= " 	WHERE "
				If lJobID > 0 Then
					sSQLStr &= " JobID = " & lJobID
				Else
					sSQLStr &= " BatchCardID = " & lBatchCardID
				End If
				' Grouping by work centre applies each centre's own OverheadPerc, and the outer
				' SELECT sums the groups. That outer aggregate returns one row even when no card
				' matches, with NULL sums.
				sSQLStr &= " 	GROUP BY TimeCard.WorkCentreID, WOrkCentre.OverheadPerc "
				sSQLStr &= " ) As TimeCard "

				With dbcConnector
					datDataSet = .GetDataSet(sSQLStr)
					Select Case .DatasetIsEmpty(datDataSet)
						Case TrueFalseErrorType.Error_Occurred
							chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
							Exit Function
						Case TrueFalseErrorType.False
							' The += keeps any amount already in the caller's totals.
							decTotalLabourCost += gcmlFunction.GetValue(datDataSet.Tables(0).Rows(0).Item("TotalLabourCost").ToString, -1)
							decTotalOverheadCost += gcmlFunction.GetValue(datDataSet.Tables(0).Rows(0).Item("TotalOverheadCost").ToString, -1)
						Case Else
							Exit Function
					End Select

				End With

				SetTotalLabourCost = True
			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

#End Region

#Region "Get BatchCard Hours function"

	''' <summary>
	''' Returns the plain sum of normal, time-and-a-half and double hours booked to a batch card,
	''' with no rate weighting: 8 + 2 + 1 gives 11. A batch card ID of 0 returns 0 without running a
	''' query.
	''' </summary>
	Public Shared Function GetBatchCardHours(ByVal lBatchCardID As Long, ByVal typConnection As IConnectionVars) As Decimal

		GetBatchCardHours = Nothing
		Try
			Dim sSQLStr As String
			Dim datDataSet As DataSet
			sSQLStr = ""

			If lBatchCardID = 0 Then Exit Function
			sSQLStr = "SELECT SUM([NormalHours]) + SUM([TimeHalfHours]) + SUM([DoubleHours]) AS TotalHours" & vbNewLine
			sSQLStr &= " FROM MFG_TimeCard " & vbNewLine
			sSQLStr &= " WHERE BatchCardID = " & lBatchCardID

			datDataSet = typConnection.dbcConnector.GetDataSet(sSQLStr)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(datDataSet)
				Case TrueFalseErrorType.Error_Occurred
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case TrueFalseErrorType.False
					GetBatchCardHours = gcmlFunction.GetValue(datDataSet.Tables(0).Rows(0).Item("TotalHours").ToString, 2)
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

#End Region
#End Region

End Class
