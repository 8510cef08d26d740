' Imports fuel transactions as a creditor invoice, imports GL budget and revised budget amounts by
' month, and keeps fleet records in line with their operating depot's GL location. The fuel and
' budget imports both read the shared _dtImportedData table and skip every row whose
' error-description column is not empty. The invoice is built in memory, its distribution lines
' are appended one at a time by SaveDistributionLine, and then it is inserted in one call. The
' budget imports instead run upsert SQL for each month column inside one database transaction,
' which is committed only when every statement succeeds. Exceptions go to the connection's error
' handler rather than propagating.
Imports LANTAVIA.Collections
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports CommonLibrary

Partial Public Class clsImport

#Region "Variables"

#End Region

	''' <summary>
	''' Builds one unposted creditor invoice from all valid imported fuel rows and inserts it,
	''' returning the insert result. The creditor comes from _lExtraID1, the invoice number or
	''' reference from _sExtraText1, and the invoice's Reference from _sExtraText2. Returns False if
	''' any of the three GL lookups fails or an exception is caught.
	''' </summary>
	Private Function WriteFuelTransactionsToCreditorInvoice() As Boolean

		Dim blnSuccess As Boolean = False
		Dim typNewCredInvoice As cls_FMS_CreditorInvoice

		Try
			typNewCredInvoice = New cls_FMS_CreditorInvoice

			Dim clsCredInvoiceTypeVar As New clsCreditorInvoiceTypeVar(_typConnection)
			Dim clsDefValCredInvoice As New clsDefaultValueVar(_typConnection, "CREDITOR_INVOICE")
			Dim lBasCategoryID As Long
			Dim decDefaultTaxRate As Decimal = clsTax.GetDefaultTaxRate(_typConnection)
			Dim decTaxCalcMarginError As Decimal
			Dim decGrossByTaxRateXGSTRate As Decimal
			Dim decNettAmount As Decimal
			' Auto numbering is on when the stored default, read as a number, equals the yes
			' value; this decides below whether _sExtraText1 becomes the reference or the invoice
			' number.
			Dim blnAutoInvoiceNo As Boolean = (CInt(Val(clsDefValCredInvoice.GetValue("AUTO_CREDITORINVOICENO", EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(_typConnection, YesNoType.YES))
			Dim decCreditorTotalGross As Decimal = 0	'used to store the total of invoice lines, gross amount, for the credit.
			Dim decCreditorTotalGST As Decimal = 0		'used to store the total of invoice lines, GST amount, for the credit.

			Dim lTradeCreditorGLAccountID As Long
			Dim lTradeCreditorGLLocationID As Long
			Dim lCreditorTaxGLAccountID As Long
			Dim lCreditorTaxGLLocationID As Long
			Dim lCreditorDiscGLAccountID As Long
			Dim lCreditorDiscGLLocationID As Long

			' This first pass totals the valid rows so the header amounts are known before any
			' distribution line is written. The per-item loop below uses the same filter, which is
			' what lets the lines net to zero.
			For Each dr As DataRow In _dtImportedData.Rows
				If dr.Item(_sErrDescColumnName) = "" Then
					decCreditorTotalGross += dr.Item("_Total_")
					decCreditorTotalGST += dr.Item("_GST_")
				End If
			Next

			' Progress is sized to the valid rows because the per-item loop below increments only
			' for those.
			ProgressReset(_lValidRows)

			lBasCategoryID = Val(clsDefValCredInvoice.GetValue("GST_CATEGORY", EnumReturnValue.DefaultValue))

			' Each call fills the ByRef account and location IDs. A False result leaves through
			' Exit Function, which returns the function's own default of False, not blnSuccess.
			If gcsiClient.GeneralLedger.SetTradeCreditor_GLDetails(lTradeCreditorGLAccountID, lTradeCreditorGLLocationID) = False Then Exit Function
			If gcsiClient.GeneralLedger.SetCreditorTax_GLDetails(lCreditorTaxGLAccountID, lCreditorTaxGLLocationID) = False Then Exit Function
			If gcsiClient.GeneralLedger.SetCreditorDisc_GLDetails(lCreditorDiscGLAccountID, lCreditorDiscGLLocationID) = False Then Exit Function

			With typNewCredInvoice
				.AdjustNoteFlag = 0
				._AutoInvoiceNo = blnAutoInvoiceNo
				If blnAutoInvoiceNo = True Then
					.InvoiceRef = _sExtraText1
				Else
					.InvoiceNo = _sExtraText1
				End If
				.AdjustNoteInvoiceID = 0
				.InvoiceDate = Today
				.CreditorID = _lExtraID1
				' CreditorID and InvoiceDate must already be set because the due date is derived
				' from both.
				.DueDate = clsDocumentAgeing.GetDueDate(.CreditorID, .InvoiceDate, _typConnection, 0, 0)
				.Reference = _sExtraText2
				.DocReferenceTypeID = clsCredInvoiceTypeVar.GetValue(e_Creditor_Invoice_Type.CREDITOR_INVOICE, ReturnTypes.ID, _typConnection)
				.GrossAmount = decCreditorTotalGross
				.TaxAmount = decCreditorTotalGST
				.Discount = 0
				' With Discount fixed at 0, the nett equals the gross total of the valid rows.
				.NettAmount = .GrossAmount - .Discount
				.BasCategoryID = lBasCategoryID

				'Handle the tax rounding issue.
				decNettAmount = .NettAmount - .NettAmount / (1 + (decDefaultTaxRate / 100))

				' decNettAmount actually holds the tax implied by the nett at the default rate: a
				' nett of 110 at rate 10 gives 110 - 110 / 1.1 = 10. When the imported tax matches
				' it exactly, the whole nett is treated as the gross that the tax covers.
				If .TaxAmount = decNettAmount Then
					decGrossByTaxRateXGSTRate = .NettAmount
				Else
					' The rate is used here as a whole-number percentage. At rate 10, a tax of 9
					' gives 9 * (100 / 10) + 9 = 99 as the gross that tax covers.
					decGrossByTaxRateXGSTRate = .TaxAmount * (100 / decDefaultTaxRate) + .TaxAmount
				End If

				' The margin is the taxable gross less its tax; with a tax of 9 at rate 10 it is
				' 99 - 9 = 90.
				decTaxCalcMarginError = decGrossByTaxRateXGSTRate - .TaxAmount

				' GST-free portion: with a nett of 110, rate 10 and tax 9 (below the implied 10),
				' it is 110 - 99 = 11. In the other branch, (G - (G - T)) - T always works out to
				' 0, so tax at or above the implied amount leaves nothing GST-free.
				If .TaxAmount < decNettAmount Then
					.BasGSTFreeAmount = .NettAmount - decGrossByTaxRateXGSTRate
				Else
					.BasGSTFreeAmount = CDec(decGrossByTaxRateXGSTRate - decTaxCalcMarginError) - .TaxAmount
				End If
				'End Adjustment

				.RecipientCreated = 1
				.EnteredDate = Now
				.EnteredByID = _typConnection.chlHandler.UserID
				.LastUpdatedByID = _typConnection.chlHandler.UserID
				.DoNotBackCalcTax = 0
				.StatusID = clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Unposted, _typConnection)
				.Notes = "Imported by " & clsUser.GetUser(_typConnection.chlHandler.UserID, _typConnection).Username _
						& " on " & _typConnection.mlpProcessor.FormatDate(Now(), "DATE_Short") & " using file: " & _sFileNameOnly

				'Save Distribution Accounts - Trade Creditor
				SaveDistributionLine(typCredInvoice:=typNewCredInvoice,
									 decAmount:=(-1 * .GrossAmount),
									 lGLAccountID:=lTradeCreditorGLAccountID,
									 lGLLocationID:=lTradeCreditorGLLocationID, sMessage:="")

				'Save Distribution Accounts - Tax
				SaveDistributionLine(typCredInvoice:=typNewCredInvoice,
									 decAmount:=.TaxAmount,
									 lGLAccountID:=lCreditorTaxGLAccountID,
									 lGLLocationID:=lCreditorTaxGLLocationID, sMessage:="")

				' The creditor line carries minus the gross, the tax line plus the tax, this
				' discount line zero, and each row line below Total - GST. The lines therefore sum
				' to zero: a gross of 110 and tax of 10 give -110 + 10 + 0 + 100 = 0.
				SaveDistributionLine(typCredInvoice:=typNewCredInvoice,
									 decAmount:=New Decimal(0),
									 lGLAccountID:=lCreditorDiscGLAccountID,
									 lGLLocationID:=lCreditorDiscGLLocationID, sMessage:="")

				'Save Distribution Accounts - Per item
				For Each dr As DataRow In _dtImportedData.Rows
					' Each row line posts to the GL account and location carried on the row
					' itself, described by litres, vehicle registration and transaction date and
					' time.
					If dr.Item(_sErrDescColumnName) = "" Then
						Dim sMessage As String = dr.Item("_Litres_") & " litres for '" & dr.Item("Vehicle registration") & "' on " & _typConnection.mlpProcessor.FormatDate(CDate(dr.Item("_TranDate_")), "DATE_AndTime")
						Dim decNettAmountByLine As Decimal = dr.Item("_Total_") - dr.Item("_GST_")

						'Save Distribution Accounts
						SaveDistributionLine(typCredInvoice:=typNewCredInvoice,
											 decAmount:=decNettAmountByLine,
											 lGLAccountID:=dr.Item("_GLAccountID_"),
											 lGLLocationID:=dr.Item("_GLLocationID_"), sMessage:=sMessage)

						ProgressIncrement()
					End If
				Next
			End With

			' ImportedClass is assigned before the insert, so it holds the built invoice whatever
			' the insert returns.
			ImportedClass = typNewCredInvoice

			' The distribution array is complete at this point; the insert receives the header and
			' all its lines in one call.
			blnSuccess = clsCreditorInvoice.InsertFMS_CreditorInvoice(typNewCredInvoice, _typConnection, False)

		Catch ex As Exception

			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

		End Try

Premature_Exit:

		Return blnSuccess

	End Function

	''' <summary>
	''' Appends one distribution line by growing InvoiceDistributions by one slot, so lines keep
	''' call order and the first call creates a one-element array holding index 0. Errors are
	''' reported, not thrown, so the caller carries on with whatever lines were added.
	''' </summary>
	Private Sub SaveDistributionLine(ByVal typCredInvoice As cls_FMS_CreditorInvoice,
									 ByVal decAmount As Decimal,
									 ByVal lGLAccountID As Long,
									 ByVal lGLLocationID As Long, Optional ByVal sMessage As String = "")

		Try
			Dim lColumn As Integer
			With typCredInvoice
				If .InvoiceDistributions Is Nothing Then
					lColumn = 0
				Else
					lColumn = .InvoiceDistributions.Length
				End If
				' ReDim takes an upper bound, so lColumn (the old length) is both the new upper
				' bound and the index of the new slot; Preserve keeps the earlier lines.
				ReDim Preserve .InvoiceDistributions(lColumn)
				.InvoiceDistributions(lColumn) = New cls_FMS_CreditorInvoiceDist
				With .InvoiceDistributions(lColumn)
					.Amount = decAmount
					.GL_AccountID = lGLAccountID
					.GL_LocationID = lGLLocationID
					.Description = sMessage
				End With
			End With
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub


#Region "Update Methods"

	''' <summary>
	''' This method compares data in the [Fleet] table with [OperatingDepot] table with encoded location; if values are 
	''' different and after validation, updates the record for the specific fleet
	''' </summary>
	''' <returns></returns>	
	''' <remarks>Attached to 'Update/Add Locations To Fleet' under Diagnostics</remarks>
	Public Function UpdateGLLocationInFleet(ByVal typConnection As IConnectionVars, Optional ByRef ListOfChangedFleets As String = "") As Long
		Dim lGLLocationFromOD As Long
		Dim lOperatingDepotID As Long
		' Returns -1 on a query error or exception and 0 when no fleet has a depot. Otherwise it
		' returns the number of fleets whose update succeeded.
		Dim lCountRecordsUpdated As Long = -1
		Try
			' The ByRef list is cleared first so it names only the fleets changed by this call,
			' joined with ", ".
			ListOfChangedFleets = String.Empty
			Dim strSQL As String
			strSQL = " SELECT " & vbNewLine
			strSQL &= " ID " & vbNewLine
			strSQL &= " ,OperatingDepotID " & vbNewLine
			strSQL &= " ,GL_Location " & vbNewLine
			strSQL &= " FROM [Fleet] " & vbNewLine
			strSQL &= " WHERE OperatingDepotID>0 " & vbNewLine
			strSQL &= " ORDER BY OperatingDepotID " & vbNewLine

			Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)

				Case TrueFalseErrorType.Err

					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

				Case TrueFalseErrorType.True

					lCountRecordsUpdated = 0

				Case TrueFalseErrorType.False

					lCountRecordsUpdated = 0

					For Each ResultRow As DataRowView In ds.Tables(0).DefaultView
						lOperatingDepotID = ResultRow.Item("OperatingDepotID")
						' The fleet's GL_Location is compared against the sales GL location of its
						' operating depot.
						lGLLocationFromOD = gcsiClient.GeneralLedger.GetSalesLocationID(lOperatingDepotID)

						If lGLLocationFromOD <> ResultRow.Item("GL_Location") Then
							' The full fleet record is loaded and saved through UpdateFleet rather
							' than having only the column updated by SQL.
							Dim typFleet As cls_Fleet = clsFleet.GetFleet(ResultRow.Item("ID"), typConnection)
							typFleet.GL_Location = lGLLocationFromOD

							If clsFleet.UpdateFleet(typFleet, typConnection) = True Then
								' Fleets whose update fails are not counted, listed or audited,
								' and the loop moves on to the next fleet.
								lCountRecordsUpdated += 1
								If ListOfChangedFleets <> "" Then ListOfChangedFleets &= ", "
								ListOfChangedFleets &= typFleet.FleetNo

								' The audit text is "Fleet No : " plus the fleet number, a new
								' line, then "GL_Location |old|new", for example "GL_Location
								' |3|7".
								Dim sLogDescription As String = "GL_Location |" & ResultRow.Item("GL_Location").ToString & "|" & lGLLocationFromOD.ToString
								sLogDescription = "Fleet No : " & typFleet.FleetNo & vbNewLine & sLogDescription

								clsAuditLog.AuditLog(EnumAuditLog_SourceName.FLEET, EnumAuditLog_Action.UPDATE, CStr(typFleet.ID), sLogDescription, typConnection, False)
							End If
						End If
					Next

			End Select

		Catch ex As Exception
			lCountRecordsUpdated = -1
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

Premature_Exit:

		Return lCountRecordsUpdated

	End Function
#End Region

#Region "Validation Methods"

	''' <summary>
	''' Returns True only when no record locks of the fleet lock type exist. Otherwise it shows one
	''' warning listing each locked fleet number with the locking user and returns False; a query
	''' error or exception also returns False.
	''' </summary>
	Public Function CheckFleetRecordLocks(ByVal typConnection As IConnectionVars) As Boolean

		Dim blnRecLocksChecked As Boolean = False
		Try
			Dim strSQL As String = ""
			strSQL = " SELECT " & vbNewLine
			strSQL &= " RL.ID " & vbNewLine
			strSQL &= " ,RL.ReferenceID " & vbNewLine
			strSQL &= " ,RL.UserID " & vbNewLine
			strSQL &= " ,F.FleetNo " & vbNewLine
			strSQL &= " ,U.Username " & vbNewLine
			strSQL &= " ,U.Name " & vbNewLine
			strSQL &= " FROM [RecordLock] RL" & vbNewLine
			strSQL &= " LEFT JOIN Param P ON P.ID = RL.RefTypeID AND P.Param = 'RECORD_LOCK_TYPE' " & vbNewLine
			strSQL &= " LEFT JOIN Fleet F ON F.ID = RL.ReferenceID " & vbNewLine
			strSQL &= " LEFT JOIN [User] U ON U.ID = RL.UserID " & vbNewLine
			' Filtering on P.NumField1 keeps only locks whose type parameter maps to the fleet
			' lock type, so locks without a matching parameter row drop out despite the LEFT JOIN.
			strSQL &= " WHERE P.NumField1 = " & (eRecordLockType.Fleet) & vbNewLine
			Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)

				Case TrueFalseErrorType.Err
					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case TrueFalseErrorType.True
					blnRecLocksChecked = True

				Case TrueFalseErrorType.False
					Dim sMsg As String = String.Empty
					Dim sUsername As String = ""
					For Each ResultRow As DataRowView In ds.Tables(0).DefaultView
						' The user's Name is shown when present, with Username as the fallback
						' when Name is blank.
						sUsername = ResultRow.Item("Name").ToString.Trim
						If sUsername = "" Then sUsername = ResultRow.Item("Username").ToString.Trim

						sMsg &= typConnection.chlHandler.GetMLMessage("clsImport_10", {CStr(ResultRow.Item("FleetNo")), sUsername}) & vbNewLine
					Next

					typConnection.chlHandler.MLMsg_Handler("clsImport_11", MsgBoxStyle.Exclamation, {sMsg})

			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
Premature_Exit:
		Return blnRecLocksChecked
	End Function

#End Region

#Region "Budget Import"

	''' <summary>
	''' Writes each valid row's monthly budget amounts into FMS_GL_MonthlyMovement and keeps an
	''' FMS_GL_Budget header for that account, location and year, all inside one transaction.
	''' Returns True only if every statement and the commit succeed. If no month column is
	''' processed, bSuccess stays False and the transaction is rolled back and reported.
	''' </summary>
	Private Function SaveGLBudgetAmount() As Boolean

		Dim bSuccess As Boolean = False

		Try
			Dim sSQL As String = ""
			Dim sMonthlyYear As String

			Dim lPeriodColumn As Integer
			Dim dteFirstColumn As DateTime

			Dim typFMS_GL_Budget As New cls_FMS_GL_Budget

			' The GL year is taken from the first valid row and used for every row's budget
			' header.
			For Each dr As DataRow In _dtImportedData.Rows
				If dr.Item(_sErrDescColumnName) = "" Then
					typFMS_GL_Budget.GLYearID = dr.Item("_GLYearID_")
					Exit For
				End If
			Next

			' Every ExecTransaction below runs inside this transaction, so the final commit or
			' rollback decides whether any of it is kept.
			_typConnection.dbcConnector.BeginTransaction()

			For count As Integer = 0 To _dtImportedData.Rows.Count - 1
				If _dtImportedData.Rows(count).Item(_sErrDescColumnName) = "" Then
					lPeriodColumn = 0
					For lColumn As Integer = 0 To _lActualColumnsInFile - 1
						' Column captions name the month. Prefixing "1 " turns "Jul-23" into "1
						' Jul-23", which parses as 1 July 2023; captions that match neither format
						' are skipped.
						sMonthlyYear = "1 " & _dtImportedData.Columns(lColumn).Caption
						If ParseDate(sMonthlyYear, dteFirstColumn, "d MMM-yy", "d MMM yy") Then
							If dteFirstColumn.Year > 1900 Then
								' lPeriodColumn counts month columns only, so the n-th month
								' column reads its period from "_GLPeriodIDn_" whatever its
								' position. With captions Account, Jul-23 and Aug-23, Jul-23 at
								' index 1 uses _GLPeriodID1_.
								lPeriodColumn += 1

								Dim typFMS_GL_MonthlyMovement As New cls_FMS_GL_MonthlyMovement

								typFMS_GL_MonthlyMovement.GLPeriodID = _dtImportedData.Rows(count).Item("_GLPeriodID" & lPeriodColumn.ToString & "_")
								typFMS_GL_MonthlyMovement.GLLocationID = _dtImportedData.Rows(count).Item("_GLLocationID_")
								typFMS_GL_MonthlyMovement.GLAccountID = _dtImportedData.Rows(count).Item("_GLAccountID_")
								typFMS_GL_MonthlyMovement.BudgetAmount = _dtImportedData.Rows(count).Item(lColumn)

								' Upsert keyed on location, account and period: an existing
								' movement has only BudgetAmount replaced, otherwise an insert
								' statement built from the object runs.
								sSQL = " IF EXISTS( "
								sSQL &= " SELECT ID FROM FMS_GL_MonthlyMovement WHERE "
								sSQL &= " GLLocationID = " & typFMS_GL_MonthlyMovement.GLLocationID
								sSQL &= " AND GLAccountID = " & typFMS_GL_MonthlyMovement.GLAccountID
								sSQL &= " AND GLPeriodID = " & typFMS_GL_MonthlyMovement.GLPeriodID
								sSQL &= " ) " & vbNewLine
								sSQL &= "    BEGIN " & vbNewLine
								sSQL &= "          UPDATE FMS_GL_MonthlyMovement " & vbNewLine
								sSQL &= "             SET [BudgetAmount] = " & typFMS_GL_MonthlyMovement.BudgetAmount & vbNewLine
								sSQL &= "          WHERE GLLocationID = " & typFMS_GL_MonthlyMovement.GLLocationID
								sSQL &= "                AND GLAccountID = " & typFMS_GL_MonthlyMovement.GLAccountID
								sSQL &= "                AND GLPeriodID = " & typFMS_GL_MonthlyMovement.GLPeriodID
								sSQL &= "    END" & vbNewLine
								sSQL &= " ELSE " & vbNewLine
								sSQL &= "    BEGIN " & vbNewLine
								sSQL &= "        " & clsGLMonthlyMovement.GetSQL_Insert_GL_MonthlyMovement(typFMS_GL_MonthlyMovement, _typConnection) & vbNewLine
								sSQL &= "    END " & vbNewLine

								bSuccess = _typConnection.dbcConnector.ExecTransaction(sSQL)
								' Exit For leaves only the column loop; the check after that loop
								' also leaves the row loop, so the failing statement's error is
								' reported after the rollback.
								If bSuccess = False Then Exit For

								typFMS_GL_Budget.GLLocationID = _dtImportedData.Rows(count).Item("_GLLocationID_")
								typFMS_GL_Budget.GLAccountID = _dtImportedData.Rows(count).Item("_GLAccountID_")

								' The header upsert repeats for every month column of the same
								' row; after its first insert, later passes take the update
								' branch.
								sSQL = " IF EXISTS( "
								sSQL &= " SELECT ID FROM FMS_GL_Budget WHERE "
								sSQL &= " GLLocationID = " & typFMS_GL_Budget.GLLocationID
								sSQL &= " AND GLAccountID = " & typFMS_GL_Budget.GLAccountID
								sSQL &= " AND GLYearID = " & typFMS_GL_Budget.GLYearID
								sSQL &= " ) " & vbNewLine
								sSQL &= "    BEGIN " & vbNewLine
								sSQL &= "        " & clsGLBudget.GetSQL_Update_FMS_GL_Budget(typFMS_GL_Budget, _typConnection) & vbNewLine
								sSQL &= "    END" & vbNewLine
								sSQL &= " ELSE " & vbNewLine
								sSQL &= "    BEGIN " & vbNewLine
								sSQL &= "        " & clsGLBudget.GetSQL_Insert_FMS_GL_Budget(typFMS_GL_Budget, _typConnection) & vbNewLine
								sSQL &= "    END " & vbNewLine

								bSuccess = _typConnection.dbcConnector.ExecTransaction(sSQL)
								If bSuccess = False Then Exit For

							End If
						End If
					Next
					If bSuccess = False Then Exit For
				End If

				' Progress advances for every row, valid or not.
				ProgressIncrement()
			Next

			If bSuccess = True Then
				bSuccess = _typConnection.dbcConnector.CommitTransaction()
			End If

			' False here covers a failed statement, a failed commit, or a run in which nothing was
			' written.
			If bSuccess = False Then
				_typConnection.dbcConnector.RollbackTransaction()
				_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			' An exception also rolls back everything written so far in the transaction.
			_typConnection.dbcConnector.RollbackTransaction()
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bSuccess

	End Function

	''' <summary>
	''' Import routine for the revised budget amounts
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function SaveGLBudgetRevisedAmount() As Boolean

		' Mirrors SaveGLBudgetAmount but fills RevisedAmount. Existing movements get Revised = 1
		' and the new amount, while missing ones are inserted from an object carrying the IDs, the
		' period and the revised amount. Transaction handling, period-column counting and the
		' header upsert behave the same way.
		Dim bSuccess As Boolean = False

		Try
			Dim sSQL As String = ""
			Dim sMonthlyYear As String

			Dim lPeriodColumn As Integer
			Dim dteFirstColumn As DateTime

			Dim typFMS_GL_Budget As New cls_FMS_GL_Budget

			For Each dr As DataRow In _dtImportedData.Rows
				If dr.Item(_sErrDescColumnName) = "" Then
					typFMS_GL_Budget.GLYearID = dr.Item("_GLYearID_")
					Exit For
				End If
			Next

			_typConnection.dbcConnector.BeginTransaction()

			For count As Integer = 0 To _dtImportedData.Rows.Count - 1
				If _dtImportedData.Rows(count).Item(_sErrDescColumnName) = "" Then
					lPeriodColumn = 0
					For lColumn As Integer = 0 To _lActualColumnsInFile - 1
						' Month parsing matches the budget import: "1 Aug-23" or "1 Aug 23" gives
						' 1 August 2023.
						sMonthlyYear = "1 " & _dtImportedData.Columns(lColumn).Caption
						If ParseDate(sMonthlyYear, dteFirstColumn, "d MMM-yy", "d MMM yy") Then
							If dteFirstColumn.Year > 1900 Then
								lPeriodColumn += 1

								Dim typFMS_GL_MonthlyMovement As New cls_FMS_GL_MonthlyMovement

								typFMS_GL_MonthlyMovement.GLPeriodID = _dtImportedData.Rows(count).Item("_GLPeriodID" & lPeriodColumn.ToString & "_")
								typFMS_GL_MonthlyMovement.GLLocationID = _dtImportedData.Rows(count).Item("_GLLocationID_")
								typFMS_GL_MonthlyMovement.GLAccountID = _dtImportedData.Rows(count).Item("_GLAccountID_")
								typFMS_GL_MonthlyMovement.RevisedAmount = _dtImportedData.Rows(count).Item(lColumn)

								sSQL = " IF EXISTS( "
								sSQL &= " SELECT ID FROM FMS_GL_MonthlyMovement WHERE "
								sSQL &= " GLLocationID = " & typFMS_GL_MonthlyMovement.GLLocationID
								sSQL &= " AND GLAccountID = " & typFMS_GL_MonthlyMovement.GLAccountID
								sSQL &= " AND GLPeriodID = " & typFMS_GL_MonthlyMovement.GLPeriodID
								sSQL &= " ) " & vbNewLine
								sSQL &= "    BEGIN " & vbNewLine
								sSQL &= "          UPDATE FMS_GL_MonthlyMovement " & vbNewLine
								' Revised is set to 1 explicitly only on the update branch; the
								' insert branch writes whatever the insert helper builds from the
								' object.
								sSQL &= "             SET Revised = 1, [RevisedAmount] = " & typFMS_GL_MonthlyMovement.RevisedAmount & vbNewLine
								sSQL &= "          WHERE GLLocationID = " & typFMS_GL_MonthlyMovement.GLLocationID
								sSQL &= "                AND GLAccountID = " & typFMS_GL_MonthlyMovement.GLAccountID
								sSQL &= "                AND GLPeriodID = " & typFMS_GL_MonthlyMovement.GLPeriodID
								sSQL &= "    END" & vbNewLine
								sSQL &= " ELSE " & vbNewLine
								sSQL &= "    BEGIN " & vbNewLine
								sSQL &= "        " & clsGLMonthlyMovement.GetSQL_Insert_GL_MonthlyMovement(typFMS_GL_MonthlyMovement, _typConnection) & vbNewLine
								sSQL &= "    END " & vbNewLine

								bSuccess = _typConnection.dbcConnector.ExecTransaction(sSQL)
								If bSuccess = False Then Exit For

								typFMS_GL_Budget.GLLocationID = _dtImportedData.Rows(count).Item("_GLLocationID_")
								typFMS_GL_Budget.GLAccountID = _dtImportedData.Rows(count).Item("_GLAccountID_")

								sSQL = " IF EXISTS( "
								sSQL &= " SELECT ID FROM FMS_GL_Budget WHERE "
								sSQL &= " GLLocationID = " & typFMS_GL_Budget.GLLocationID
								sSQL &= " AND GLAccountID = " & typFMS_GL_Budget.GLAccountID
								sSQL &= " AND GLYearID = " & typFMS_GL_Budget.GLYearID
								sSQL &= " ) " & vbNewLine
								sSQL &= "    BEGIN " & vbNewLine
								sSQL &= "        " & clsGLBudget.GetSQL_Update_FMS_GL_Budget(typFMS_GL_Budget, _typConnection) & vbNewLine
								sSQL &= "    END" & vbNewLine
								sSQL &= " ELSE " & vbNewLine
								sSQL &= "    BEGIN " & vbNewLine
								sSQL &= "        " & clsGLBudget.GetSQL_Insert_FMS_GL_Budget(typFMS_GL_Budget, _typConnection) & vbNewLine
								sSQL &= "    END " & vbNewLine

								bSuccess = _typConnection.dbcConnector.ExecTransaction(sSQL)
								If bSuccess = False Then Exit For

							End If
						End If
					Next
					If bSuccess = False Then Exit For
				End If

				' As in the budget import, progress counts every row, including rows with errors.
				ProgressIncrement()
			Next

			If bSuccess = True Then
				bSuccess = _typConnection.dbcConnector.CommitTransaction()
			End If

			If bSuccess = False Then
				_typConnection.dbcConnector.RollbackTransaction()
				_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			' An exception rolls back all revised amounts and headers written so far.
			_typConnection.dbcConnector.RollbackTransaction()
			_typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bSuccess

	End Function

#End Region

End Class
