' Builds a bank deposit slip for a set of cash receipts as paged markup, previews it, and can then
' record the deposit. PrintBankDeposit creates an instance, and the constructor loads the bank
' account, the section templates and the payment method IDs. PrintDocument then builds one page
' per pass: header, cheque lines from GetLines, totals from GetTotals once all lines are placed,
' then footer. GetLines or GetTotals sets _bMoreToCome when space runs out, which starts another
' page. The templates, company info and payment IDs are shared across instances, while the line
' counter and running totals live in the instance, so each instance serves a single print run.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsBankDepositPrint
	''' <summary>
	''' Total vertical space per page, in the same units as the section heights read from each
	''' template's NumField1.
	''' </summary>
	Const dPageHeight As Double = 297

	Private _iPageNumber As Integer
	Private _iFooterHeight As Integer
	''' <summary>
	''' Index into _lCashReceiptHeaders that survives between GetLines calls, so each new page
	''' resumes at the receipt that did not fit on the previous one.
	''' </summary>
	Private _iLineCounter As Integer
	Private _bMoreToCome As Boolean
	Private _iCurrPageHeight As Integer
	Private _stbCurrentPage As New System.Text.StringBuilder
	Private _sPages() As String
	Private _hstImages As Hashtable = New Hashtable
	''' <summary>
	''' Running totals per payment group, each receipt added once because the line loop moves past
	''' it only after adding it.
	''' </summary>
	Private _decTotalCheque, _decTotalCash, _decTotalCreditCard, _decTotalDirectDeposit As Decimal
	''' <summary>
	''' Last loaded receipt header; it is refetched only when the ID changes, so a cheque deferred
	''' to the next page is not loaded again.
	''' </summary>
	Private _typCashReceipt As New cls_FMS_CashReceiptsHeader
	Private _lCashReceiptHeaders() As Long
	Private _typBankAccount As cls_FMS_BankAccount
	Private _typDebtor As clsDebtor = New clsDebtor
	Private _typConnection As IConnectionVars

	Private Shared _lLastLanguageID As Long
	''' <summary>
	''' Section templates keyed by parameter Code; rebuilt when empty, on a language mismatch, or
	''' when the parameters changed since _dteLastUpdated.
	''' </summary>
	Private Shared _hstFormats As Hashtable
	Private Shared _dteLastUpdated As DateTime
	Private Shared _typCompanyInfo As cls_CompanyInfo
	''' <summary>
	''' Payment method IDs resolved from PAYMENT_TYPE; a cash ID of 0 means they have not been
	''' loaded yet.
	''' </summary>
	Private Shared _lPaymentMethodID_Cash, _lPaymentMethodID_CreditCard, _lPaymentMethodID_Cheque_Manual, _
				   _lPaymentMethodID_Cheque_Auto, _lPaymentMethodID_EFT_Manual, _lPaymentMethodID_EFT_Auto As Long

	''' <summary>
	''' Shows the preview first, then, if bCreateDeposit is set, asks for confirmation before
	''' saving; any exception goes to Err_Handler rather than to the caller.
	''' </summary>
	Public Shared Sub PrintBankDeposit(ByVal lCashReceiptID() As Long, ByVal lBankAccountID As Long, ByVal bCreateDeposit As Boolean, ByVal typConnection As IConnectionVars)
		Try
			Dim clsPrinter As New clsBankDepositPrint(lCashReceiptID, lBankAccountID, typConnection)
			clsPrinter.PrintDocument()

			If bCreateDeposit Then
				Dim typBankDeposit As New cls_FMS_BankDeposit
				' Answering No leaves the preview already shown but records no deposit.
				If typConnection.chlHandler.MLMsg_Handler("clsBankDepositPrint_1", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub

				typBankDeposit.BankAccountID = lBankAccountID
				typBankDeposit.UserID = typConnection.chlHandler.UserID
				typBankDeposit._CashReceiptIDs = lCashReceiptID
				If clsBankDeposit.InsertFMS_BankDeposit(typBankDeposit, typConnection) Then
					typConnection.chlHandler.MLMsg_Handler("clsBankDepositPrint_2", MsgBoxStyle.Information, typBankDeposit.DepositNo)
				End If
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub LoadFormats()
		Try
			' Reads every BANK_DEPOSIT_PRINT_FORMAT row; each row's Code names a section such as
			' DOCUMENT_HEADER or LINE_DETAIL.
			Dim dstParams As DataSet = _typConnection.prmParameters.GetParamDataset("BANK_DEPOSIT_PRINT_FORMAT", True, False)

			' An Error result matches neither case and leaves the current cache as it was.
			Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstParams)
				Case TrueFalseErrorType.True
					_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				Case TrueFalseErrorType.False
					Dim typParam As cls_Param
					' A fresh table replaces the whole cache, so codes deleted from the parameters
					' disappear too.
					_hstFormats = New Hashtable

					For iCounter As Integer = 0 To dstParams.Tables(0).Rows.Count - 1
						typParam = _typConnection.prmParameters.PopulateParam(dstParams, iCounter)
						_hstFormats(dstParams.Tables(0).Rows(iCounter)("Code")) = typParam
					Next

					' Sorting descending and taking the first row gives the newest LastUpdated,
					' which the constructor later compares to detect changes.
					_dteLastUpdated = New DataView(dstParams.Tables(0), "", "LastUpdated DESC", DataViewRowState.CurrentRows).Item(0)("LastUpdated")
			End Select
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub New(ByVal lCashReceiptHeaders() As Long, ByVal lBankAccountID As Long, ByVal typConnection As IConnectionVars)
		Try
			_typConnection = typConnection
			_lCashReceiptHeaders = lCashReceiptHeaders

			_typBankAccount = clsBankAccount.GetFMS_BankAccount(lBankAccountID, typConnection)

			' Company info is reloaded only on this branch, so a format update alone does not
			' refresh it.
			If _hstFormats Is Nothing Or _lLastLanguageID <> sysInfo.CurrentLanguageID Then
				LoadFormats()
				_typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
			ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "BANK_DEPOSIT_PRINT_FORMAT", typConnection) Then
				LoadFormats()
			End If

			' If PAYMENT_TYPE has no cash row, the ID stays 0 and this lookup runs again on every
			' construction.
			If _lPaymentMethodID_Cash = 0 Then
				Dim dstParams As DataSet

				'Get the ids for all payment methods
				dstParams = typConnection.prmParameters.GetParamDataset("PAYMENT_TYPE", True, False)

				If typConnection.dbcConnector.DatasetIsEmpty(dstParams) = TrueFalseErrorType.False Then
					For lCounter As Integer = 0 To dstParams.Tables(0).Rows.Count - 1
						' NumField1 holds the ePaymentType value and ID holds the payment method
						' ID that receipts carry in PaymentMethodID.
						Select Case dstParams.Tables(0).Rows(lCounter).Item("NumField1")
							Case ePaymentType.Cash
								_lPaymentMethodID_Cash = dstParams.Tables(0).Rows(lCounter).Item("ID")
							Case ePaymentType.CreditCard
								_lPaymentMethodID_CreditCard = dstParams.Tables(0).Rows(lCounter).Item("ID")
							Case ePaymentType.ChequeManual
								_lPaymentMethodID_Cheque_Manual = dstParams.Tables(0).Rows(lCounter).Item("ID")
							Case ePaymentType.ChequeAuto
								_lPaymentMethodID_Cheque_Auto = dstParams.Tables(0).Rows(lCounter).Item("ID")
							Case ePaymentType.EFTManual
								_lPaymentMethodID_EFT_Manual = dstParams.Tables(0).Rows(lCounter).Item("ID")
							Case ePaymentType.EFTAuto
								_lPaymentMethodID_EFT_Auto = dstParams.Tables(0).Rows(lCounter).Item("ID")
						End Select
					Next
				End If
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Function PrintDocument(Optional ByVal bPreview As Boolean = True) As String()
		Try
			Dim sFooter, sHeader As String
			Dim iNextLineHeight, iHeaderHeight As Integer
			Dim hstNewImages As New Hashtable

			sFooter = ""
			sHeader = ""
			ReDim _sPages(-1)

			' Header and footer are built once and reused on every page, so the printed date and
			' time match across pages.
			sHeader = GetHeader(iHeaderHeight)
			sFooter = GetFooter(_iFooterHeight)

			_bMoreToCome = True

			While _bMoreToCome = True
				_bMoreToCome = False

				' From the second pass on, the finished page is pushed into _sPages before a new
				' one starts.
				If _iPageNumber > 0 Then
					ReDim Preserve _sPages(_sPages.Length)
					_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
					_stbCurrentPage = New System.Text.StringBuilder
					_iCurrPageHeight = 0
				End If

				_iPageNumber += 1

				_stbCurrentPage.Append(sHeader)
				_iCurrPageHeight += iHeaderHeight
				iNextLineHeight = 0

				' Space left = page height minus what is used minus the footer; with a header of
				' 40 and a footer of 20 the lines get 297 - 40 - 20 = 237.
				_stbCurrentPage.Append(GetLines(dPageHeight - _iCurrPageHeight - _iFooterHeight, iNextLineHeight))
				_iCurrPageHeight += iNextLineHeight
				iNextLineHeight = 0

				' If the totals do not fit, GetTotals sets _bMoreToCome and the next page carries
				' a header, an empty lines block and the totals.
				If Not _bMoreToCome Then
					_stbCurrentPage.Append(GetTotals(dPageHeight - _iCurrPageHeight - _iFooterHeight, iNextLineHeight))
					_iCurrPageHeight += iNextLineHeight
					iNextLineHeight = 0
				End If

				_stbCurrentPage.Append(sFooter)
			End While

			' The last page is still in the builder when the loop ends and is pushed here.
			ReDim Preserve _sPages(_sPages.Length)
			_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

			' Page tokens are filled only after all pages exist, because %NumPages% needs the
			' count; with 3 pages, page 2 gets 2 and 3.
			For i As Integer = 0 To _sPages.Length - 1
				_stbCurrentPage = New System.Text.StringBuilder(_sPages(i))
				_stbCurrentPage.Replace("%PageNo%", i + 1)
				_stbCurrentPage.Replace("%NumPages%", _sPages.Length)

				_sPages(i) = _stbCurrentPage.ToString
			Next

			'Look for any images and store
			Call clsPrinting.GetPrintingImages(_sPages(0), _hstImages, _typConnection)

			Dim pprPrinting As New Print_Preview.PrintPreview(False)
			' With bPreview False nothing is shown and the pages are only returned.
			If bPreview Then
				If _typConnection.chlHandler.SecurityObject.IsSuperUser Then pprPrinting.EditingMode = True
				pprPrinting.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
			End If

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		' After a caught exception this can return the pages built so far.
		Return _sPages
	End Function

	Private Function GetHeader(ByRef iSectionHeight As Integer) As String
		Dim sHeader As String = ""

		Try
			Dim stb As New System.Text.StringBuilder

			stb.Append(GetReportXML("DOCUMENT_HEADER", iSectionHeight))

			' Values from account and company data are HTML-encoded before insertion because the
			' template is markup.
			stb.Replace("%CompanyName%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.Name))
			stb.Replace("%BSBNo%", System.Web.HttpUtility.HtmlEncode(_typBankAccount.BSBNo))
			stb.Replace("%AccountNo%", System.Web.HttpUtility.HtmlEncode(_typBankAccount.AccountNo))
			stb.Replace("%AccountName%", System.Web.HttpUtility.HtmlEncode(_typBankAccount.AccountName))

			stb.Replace("%PrintedBy%", _typConnection.chlHandler.UserName)
			stb.Replace("%DatePrinted%", _typConnection.mlpProcessor.FormatDate(Now(), "DATE_Short"))
			stb.Replace("%TimePrinted%", _typConnection.mlpProcessor.FormatDate(Now(), "DATE_Time"))

			sHeader = stb.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sHeader
	End Function

	Private Function GetFooter(ByRef iSectionHeight As Integer) As String
		Dim sFooter As String = ""
		Try
			Dim stb As New System.Text.StringBuilder

			stb.Append(GetReportXML("DOCUMENT_FOOTER", iSectionHeight))

			sFooter = stb.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sFooter
	End Function

	''' <summary>
	''' Places cheque lines at absolute Y positions starting at _iCurrPageHeight; cash, credit card
	''' and EFT receipts only feed the totals and use no space.
	''' </summary>
	Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
		Dim sLines As String = ""
		Try
			Dim stb As New System.Text.StringBuilder
			Dim iNextLine As Integer
			Dim iLinesFooterHeight As Integer
			Dim sLineFormat, sCashReceiptPayer As String
			Dim iTotalLinesHeight As Integer

			sCashReceiptPayer = ""
			sLineFormat = GetReportXML("LINE_DETAIL", iNextLine)

			iTotalLinesHeight = _iCurrPageHeight
			For _iLineCounter = _iLineCounter To _lCashReceiptHeaders.Length - 1
				If _typCashReceipt.ID <> _lCashReceiptHeaders(_iLineCounter) Then _typCashReceipt = clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(_lCashReceiptHeaders(_iLineCounter), _typConnection)

				Select Case _typCashReceipt.PaymentMethodID
					Case _lPaymentMethodID_Cheque_Auto, _lPaymentMethodID_Cheque_Manual
						'This layout is only for cheques, direct deposits are in the totals area
						If iAvailable < iNextLine Then
							'Data completed for this page
							_bMoreToCome = True
							Exit For
						End If

						_decTotalCheque += _typCashReceipt.TotalAmount
						'Get the debtor name
						_typDebtor.GetDetails(_typCashReceipt.CustomerID, "", sCashReceiptPayer, "", "", AdvancedTextBox.eSearchField.BIB, _typConnection.chlHandler)

						' Replace acts on the whole builder, but earlier lines' tokens are already
						' filled, so only the newly appended line changes.
						stb.Append(sLineFormat)
						stb.Replace("%LineY1%", iTotalLinesHeight)
						stb.Replace("%LineY2%", iTotalLinesHeight + iNextLine)

						stb.Replace("%ChequeNo%", System.Web.HttpUtility.HtmlEncode(_typCashReceipt.DDChequeReferenceNo))
						stb.Replace("%Drawer%", System.Web.HttpUtility.HtmlEncode(_typCashReceipt.DDPayeeName))
						stb.Replace("%Bank%", System.Web.HttpUtility.HtmlEncode(_typCashReceipt.DDChequeBank))
						stb.Replace("%BranchAccount%", System.Web.HttpUtility.HtmlEncode(_typCashReceipt.DDChequeBSB_Branch))
						stb.Replace("%Amount%", _typConnection.mlpProcessor.FormatNumber(System.Convert.ToDouble(_typCashReceipt.TotalAmount), "Currency"))

						iSectionHeight += iNextLine
						iTotalLinesHeight += iNextLine
						iAvailable -= iNextLine

					' Non-cheque receipts are totalled whatever space remains, and the loop moves
					' past them.
					Case _lPaymentMethodID_Cash
						_decTotalCash += _typCashReceipt.TotalAmount
					Case _lPaymentMethodID_CreditCard
						_decTotalCreditCard += _typCashReceipt.TotalAmount
					Case _lPaymentMethodID_EFT_Manual, _lPaymentMethodID_EFT_Auto
						_decTotalDirectDeposit += _typCashReceipt.TotalAmount
				End Select
			Next

			'Add the footer
			stb.Append(GetLinesFooter(iTotalLinesHeight, iLinesFooterHeight))
			iSectionHeight += iLinesFooterHeight

			sLines = stb.ToString
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sLines
	End Function

	''' <summary>
	''' Positions the LINES_FOOTER template at iHeight and reports its height through
	''' iSectionHeight.
	''' </summary>
	Private Function GetLinesFooter(ByVal iHeight As Integer, ByRef iSectionHeight As Integer) As String
		Dim sLinesFooter As String = ""

		Try
			sLinesFooter = GetReportXML("LINES_FOOTER", iSectionHeight)
			sLinesFooter = sLinesFooter.Replace("%LineY1%", iHeight)
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sLinesFooter
	End Function

	''' <summary>
	''' Places the totals block at fixed offsets of 0, 5, 10, 15, 20 and 21 below the current
	''' height; with 250 used, a footer of 20 and a block of 30, the 27 left is too little and the
	''' block moves to the next page.
	''' </summary>
	Private Function GetTotals(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
		Dim sTotals As String = ""
		Try
			Dim stb As New System.Text.StringBuilder

			stb.Append(GetReportXML("TOTALS", iSectionHeight))

			' A block that does not fit reports height 0 and no text, so the caller adds nothing
			' to this page.
			If iAvailable < iSectionHeight Then
				'Data completed for this page
				iSectionHeight = 0
				_bMoreToCome = True

				Return ""
			End If

			stb.Replace("%LineY1%", _iCurrPageHeight)
			stb.Replace("%LineY2%", _iCurrPageHeight + 5)
			stb.Replace("%LineY3%", _iCurrPageHeight + 10)
			stb.Replace("%LineY4%", _iCurrPageHeight + 15)
			stb.Replace("%LineY5%", _iCurrPageHeight + 20)
			stb.Replace("%LineY6%", _iCurrPageHeight + 21)

			stb.Replace("%TotalCheques%", _typConnection.mlpProcessor.FormatNumber(System.Convert.ToDouble(_decTotalCheque), "Currency"))
			stb.Replace("%TotalCash%", _typConnection.mlpProcessor.FormatNumber(System.Convert.ToDouble(_decTotalCash), "Currency"))
			stb.Replace("%TotalCreditCard%", _typConnection.mlpProcessor.FormatNumber(System.Convert.ToDouble(_decTotalCreditCard), "Currency"))
			stb.Replace("%TotalDirectDeposits%", _typConnection.mlpProcessor.FormatNumber(System.Convert.ToDouble(_decTotalDirectDeposit), "Currency"))
			' The grand total is the sum of the four group totals.
			stb.Replace("%TotalReceipts%", _typConnection.mlpProcessor.FormatNumber(System.Convert.ToDouble(_decTotalCheque + _decTotalCash + _decTotalCreditCard + _decTotalDirectDeposit), "Currency"))

			sTotals = stb.ToString

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sTotals
	End Function

	''' <summary>
	''' Returns the template markup from TextField4 and sets its height from NumField1; an unknown
	''' code returns an empty string and leaves iSectionHeight unchanged.
	''' </summary>
	Private Function GetReportXML(ByVal sSectionName As String, ByRef iSectionHeight As Integer) As String
		Dim sSectionText As String = ""
		Try
			Dim typParam As cls_Param = _hstFormats(sSectionName)

			If Not typParam Is Nothing Then
				sSectionText = typParam.TextField4
				iSectionHeight = CInt(typParam.NumField1)
			End If

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSectionText
	End Function
End Class
