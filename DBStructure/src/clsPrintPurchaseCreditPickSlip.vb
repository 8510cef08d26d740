' Renders a purchase credit as a paginated picking slip or despatch docket by filling text
' templates, held as parameter records, with the credit's header, line, batch, note and
' extra-charge data. A shared entry point builds an instance, and its constructor loads the
' templates and reads the credit's rows. PrintDocument then loops page by page: it calls GetHeader
' once, then GetLines, GetNotes and GetExtraChargeLines against the height left above the footer,
' and GetFooter on each page. The section builders keep resume counters in fields and set
' _bMoreToCome when they run out of room, which makes the loop open another page. Finished pages
' get page numbers and can be previewed, and the credit's printed flag is then updated.
Imports LANTAVIA
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports System.Text
Imports LANTAVIA.Entities
Imports Print_Preview.PrintPreview_CommonFunction
Imports DevExpress.XtraPrinting
Imports System.Drawing.Printing
Imports AdvancedSearch

''' <summary>
''' PrintDocument resets only _sPages and _iNoteCharStart, so the page, line, batch and extra-charge
''' counters carry over if it is called twice on one instance; each entry point here creates a new
''' instance per credit.
''' </summary>
Public Class clsPrintPurchaseCreditPickSlip
	''' <summary>
	''' Usable page height, in the same units as the template section heights. GetHeader replaces it
	''' with the DOCUMENT_HEADER format's NumField2 when that value is above zero.
	''' </summary>
	Private _decPageHeight As Double = 210
	''' <summary>
	''' Markup of the page being built; it is moved into _sPages when the next page starts, or after
	''' the loop for the last page.
	''' </summary>
	Private _stbCurrentPage As New StringBuilder
	Private _sPages As String()
	Private _iPageNumber As Integer
	''' <summary>
	''' Resume indexes for lines, extra charges and batches. Each For loop starts from the field's
	''' current value, so an Exit For leaves the field on the row still to be printed, and the next
	''' page picks up there.
	''' </summary>
	Private _iLineCounter As Integer
	Private _iExtraChargeLineCounter As Integer
	Private _iBatchLineCounter As Integer
	''' <summary>
	''' Set when a section stopped part way. The next page then prints a continuation marker instead
	''' of the normal first values or title, and the flag is cleared.
	''' </summary>
	Private _bLineContinued As Boolean
	''' <summary>
	''' Cleared at the start of each page pass and set by any section that ran out of room;
	''' GetFooter reads it to choose between totals and the continued caption.
	''' </summary>
	Private _bMoreToCome As Boolean
	''' <summary>
	''' Height used so far on the current page; reset to 0 when a new page starts.
	''' </summary>
	Private _iCurrPageHeight As Integer
	Private _typPurchaseCredit As cls_PurchaseCredit
	''' <summary>
	''' Shared across instances: the newest LastUpdated stamp and the language ID of the last loaded
	''' formats, which the constructor compares to decide whether to reload.
	''' </summary>
	Private Shared _dteLastUpdated As Date
	Private Shared _lLastLanguageID As Long

	''' <summary>
	''' Images referenced by the first page's markup, filled by clsPrinting.GetPrintingImages in
	''' PrintDocument and read back by the batch printer.
	''' </summary>
	Private _hstImages As New Hashtable
	Private _typCompanyInfo As cls_CompanyInfo
	''' <summary>
	''' _dtvBatches gets its RowFilter set to one line's ID at a time in GetLines.
	''' </summary>
	Private _dtvLines, _dtvBatches As DataView
	Private _dtsExtraCharges As DataSet
	Private _typSupplierProduct As New cls_WMS_SupplierProduct

	Public Property Images As Hashtable
		Get
			Images = _hstImages
		End Get
		Set(value As Hashtable)
			_hstImages = value
		End Set
	End Property

	''' <summary>
	''' 1-based character position in the credit notes where the next note row begins, so GetNotes
	''' can resume on the following page.
	''' </summary>
	Private _iNoteCharStart As Integer
	Private _bDespatchDocket As Boolean
	Private _bPrintZeroLines As Boolean

	''' <summary>
	''' Translated captions shared by all instances, refreshed together with the formats in the
	''' constructor.
	''' </summary>
	Private Shared _sTelephoneNo As String
	Private Shared _sFaxNumber As String
	Private Shared _sRePrinted As String
	Private Shared _sContinued As String
	''' <summary>
	''' Shared PURCHASE_CREDIT default values, created by the first constructor call and read by the
	''' static print methods.
	''' </summary>
	Private Shared _typDefaultValueVar As clsDefaultValueVar


	''' <summary>
	''' Selects the despatch docket variant: its templates, title, delivery date, reprint test and
	''' printed flag.
	''' </summary>
	Public WriteOnly Property IsDespatch As Boolean
		Set(value As Boolean)
			_bDespatchDocket = value
		End Set
	End Property

	Public WriteOnly Property PrintZeroLines As Boolean
		Set(value As Boolean)
			_bPrintZeroLines = value
		End Set
	End Property

	''' <summary>
	''' Carrier parameter loaded in the constructor; its Code and Description fill the header.
	''' </summary>
	Private _typCarrier As New cls_Param

	''' <summary>
	''' Prints one credit as a picking slip with preview, and loads the credit details first when
	''' the caller passes none.
	''' </summary>
	Public Shared Sub PrintPurchaseCreditPickSlip(ByVal lPurchaseCreditID As Long, ByVal typConnection As Interfaces.IConnectionVars, Optional ByVal typPurchaseCredit As cls_PurchaseCredit = Nothing)

		Try
			If typPurchaseCredit Is Nothing Then typPurchaseCredit = clsPurchaseCredit.GetPurchaseCreditDetails(lPurchaseCreditID, typConnection)

			' The constructor runs before the property assignments below, and it creates
			' _typDefaultValueVar on first use, which the PrintZeroLines line depends on.
			With New clsPrintPurchaseCreditPickSlip(typPurchaseCredit, typConnection)
				.IsDespatch = False
				' Zero lines print when the PC_PRINTZEROLINES_PS default, read as a number, equals
				' the ID of the Print entry in the yes/no list.
				.PrintZeroLines = Val(_typDefaultValueVar.GetValue("PC_PRINTZEROLINES_PS", EnumReturnValue.VALUE_OBJECT)) = clsYesNoVar.GetValue(typConnection, YesNoType.Print, ReturnTypes.ID)
				.PrintDocument(True, typConnection)

			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Same steps as the picking slip entry point, but in despatch mode and reading the
	''' PC_PRINTZEROLINES_DD default.
	''' </summary>
	Public Shared Sub PrintPurchaseCreditDespatch(ByVal lPurchaseCreditID As Long, ByVal typConnection As Interfaces.IConnectionVars, Optional ByVal typPurchaseCredit As cls_PurchaseCredit = Nothing)

		Try
			If typPurchaseCredit Is Nothing Then typPurchaseCredit = clsPurchaseCredit.GetPurchaseCreditDetails(lPurchaseCreditID, typConnection)

			With New clsPrintPurchaseCreditPickSlip(typPurchaseCredit, typConnection)
				.IsDespatch = True
				.PrintZeroLines = Val(_typDefaultValueVar.GetValue("PC_PRINTZEROLINES_DD", EnumReturnValue.VALUE_OBJECT)) = clsYesNoVar.GetValue(typConnection, YesNoType.Print, ReturnTypes.ID)
				.PrintDocument(True, typConnection)
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	Public Shared Sub PrintBatchPurchaseCredit(dicCreditIDs As Dictionary(Of Long, String), prgProgress As ProgressBar, lblProgress As Label, typConnection As Interfaces.IConnectionVars)
		' Build the pages of each credit and send them to the printer in batches
		Try
			Dim aryTotalLines(), aryAddLines() As String
			Dim iLineCount, iStartPos, iTempCount As Integer
			Dim typPurchaseCredit As cls_PurchaseCredit

			Dim hstImages As New Hashtable
			Dim objPS As New Drawing.Printing.PrinterSettings
			Dim objPreview As New Print_Preview.PrintPreview(False)

			Dim typDef As New clsDefaultValueVar(typConnection, "PRINTING")

			' Nothing is built or printed unless the user confirms the print dialog.
			If objPreview.ShowPrintDialog(objPS) = Windows.Forms.DialogResult.OK Then

				' Page limit per print job, from the PRINTING default group.
				Dim iMaxPages As Integer = Val(typDef.GetValue("MaxPagePerPrintJob", EnumReturnValue.VALUE_OBJECT))
				If iMaxPages = 0 Then iMaxPages = 10 ' Default to 10 pages if value is 0

				ReDim aryTotalLines(-1)
				iLineCount = 0
				prgProgress.Value = 0
				prgProgress.Maximum = dicCreditIDs.Count
				prgProgress.Visible = True
				lblProgress.Visible = True
				lblProgress.Text = "0 / " & dicCreditIDs.Count
				Dim iCount As Integer = 0
				For Each lCreditID As Long In dicCreditIDs.Keys
					iLineCount += 1
					typPurchaseCredit = clsPurchaseCredit.GetPurchaseCreditDetails(lCreditID, typConnection)
					Dim objPrintPurchaseCredit As New clsPrintPurchaseCreditPickSlip(typPurchaseCredit, typConnection)
					' PrintDocument(False) skips the preview but still sets the credit's printed
					' flag. These instances keep the default picking slip mode.
					aryAddLines = objPrintPurchaseCredit.PrintDocument(False, typConnection)
					hstImages = objPrintPurchaseCredit.Images
					iStartPos = aryTotalLines.Length
					' Grows the collected pages by the new credit's page count. For example, 7
					' pages held plus 4 new gives length 11, and the copy loop fills indexes 7 to
					' 10.
					ReDim Preserve aryTotalLines(aryTotalLines.Length + (aryAddLines.Length - 1))
					For iTempCount = 0 To aryAddLines.Length - 1
						aryTotalLines(iStartPos + iTempCount) = aryAddLines(iTempCount)
					Next
					' A job is sent once the pages held reach the limit, so a credit's pages
					' always stay in one job and a job can exceed the limit. With a limit of 10
					' and 4 pages per credit, the third credit brings the total to 12, and all 12
					' pages go out together.
					If aryTotalLines.Length >= iMaxPages Then
						objPreview.PrintToPrinter(aryTotalLines, Nothing, objPS, hstImages)
						ReDim aryTotalLines(-1)
					End If
					prgProgress.Increment(1)
					iCount += 1
					lblProgress.Text = iCount & " / " & dicCreditIDs.Count
					' Lets the progress bar and label repaint while the loop keeps the UI thread
					' busy.
					Application.DoEvents()
				Next
				prgProgress.Value = prgProgress.Maximum
				' Sends whatever is left after the last credit as a final job.
				If aryTotalLines.Length > 0 Then objPreview.PrintToPrinter(aryTotalLines, typConnection.chlHandler.ApplicationObject, objPS, hstImages)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Format templates keyed by their Code. This is an instance field, so it starts as Nothing in
	''' each new object.
	''' </summary>
	Private _hstPrintFormats As Hashtable

	''' <summary>
	''' Reads every PURCHASE_CREDIT_PICKSLIP_PRINT_FORMAT parameter into _hstPrintFormats, keyed by
	''' Code, and records the current language and the newest change time. An empty result leaves
	''' the table and stamps untouched, and a data error goes to the error handler.
	''' </summary>
	Private Sub LoadFormats(ByVal typConnection As Interfaces.IConnectionVars)
		Try
			Dim dtsData As DataSet
			Dim iCount As Integer
			Dim typParam As cls_Param

			dtsData = typConnection.prmParameters.GetParamDataset("PURCHASE_CREDIT_PICKSLIP_PRINT_FORMAT", True, False)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
				Case TrueFalseErrorType.[Error]
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				Case TrueFalseErrorType.[False]
					_lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
					_hstPrintFormats = New Hashtable
					For iCount = 0 To dtsData.Tables(0).Rows.Count - 1
						typParam = typConnection.prmParameters.PopulateParam(dtsData, iCount)
						_hstPrintFormats(dtsData.Tables(0).Rows(iCount).Item("Code")) = typParam
					Next
					' Sorting a view by LastUpdated descending and taking row 0 gives the newest
					' change time of any format row; the False case guarantees at least one row.
					_dteLastUpdated = (New DataView(dtsData.Tables(0)) With {.Sort = "LastUpdated DESC"}).Item(0).Item("LastUpdated")
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	Public Sub New(ByVal typPurchaseCredit As cls_PurchaseCredit, ByVal typConnection As Interfaces.IConnectionVars)
		Try
			_typPurchaseCredit = typPurchaseCredit

			_typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

			' Load all the formats from parameter files.
			If _typDefaultValueVar Is Nothing = True Then _typDefaultValueVar = New clsDefaultValueVar(typConnection, "PURCHASE_CREDIT")

			' Formats and captions are loaded when the table is empty or the UI language differs
			' from the one last loaded. Otherwise they are reloaded only when IsUpdatedSince
			' reports a change after _dteLastUpdated.
			If _hstPrintFormats Is Nothing = True Or typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID Then
				LoadFormats(typConnection)
				' Each caption is found by its English description in the TRANSLATIONS parameters.
				_sTelephoneNo = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.SP_COMPARISONTYPE_EQUAL, "Telephone", SearchParam_SortByTypes.SP_SORTBYTYPE_DESCRIPTION)
				_sFaxNumber = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.SP_COMPARISONTYPE_EQUAL, "Fax", SearchParam_SortByTypes.SP_SORTBYTYPE_DESCRIPTION)
				_sRePrinted = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.SP_COMPARISONTYPE_EQUAL, "Reprint", SearchParam_SortByTypes.SP_SORTBYTYPE_DESCRIPTION)
				_sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.SP_COMPARISONTYPE_EQUAL, "(Cont.)", SearchParam_SortByTypes.SP_SORTBYTYPE_DESCRIPTION)
			Else
				If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "PURCHASE_ORDER_PRINT_FORMAT", typConnection) Then LoadFormats(typConnection)
			End If

			' Rows are read once per instance; GetLines and GetExtraChargeLines page through them
			' using the resume counters.
			_dtvLines = clsPurchaseCreditLine.GetPurchaseCreditLines(typPurchaseCredit.ID, typConnection)
			_dtvBatches = clsPurchaseCreditBatchDetail.GetPurchaseCreditBatchDetails(typPurchaseCredit.ID, typConnection)
			_dtsExtraCharges = clsPurchaseCreditExtraCharges.GetPurchaseCreditExtraCharges(typPurchaseCredit.ID, typConnection)
			_typCarrier = typConnection.prmParameters.GetParamClass("CARRIER", typPurchaseCredit.CarrierID)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub


	''' <summary>
	''' Builds every page of the document and returns the pages as markup strings. When bPreview is
	''' set, it also shows them in the preview window.
	''' </summary>
	Private Function PrintDocument(ByVal bPreview As Boolean, ByVal typConnection As Interfaces.IConnectionVars) As String()
		Try
			Dim iPageContent As Integer
			Dim iPageHead As Integer
			Dim iPageFoot As Integer
			Dim sHead As String = ""
			Dim iCount As Integer
			Dim objPreview As Print_Preview.PrintPreview

			' Notes restart at their first character for each document.
			_iNoteCharStart = 1

			ReDim _sPages(-1)


			' GetHeader runs once, before any available height is worked out, because it can
			' replace _decPageHeight. Its filled markup is reused on every page.
			sHead = GetHeader(iPageHead, typConnection)
			' This first call only measures the footer height. Its text is discarded, and the
			' footer is rebuilt at the end of each page so that it sees the final _bMoreToCome.
			GetFooter(iPageFoot, typConnection)

			_bMoreToCome = True

			Do While _bMoreToCome = True
				_bMoreToCome = False

				' From the second pass on, the previous page is stored and the buffer and height
				' are reset. The first pass writes into the fresh buffer.
				If _iPageNumber > 0 Then
					ReDim Preserve _sPages(_sPages.Length)
					_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
					_stbCurrentPage = New StringBuilder
					_iCurrPageHeight = 0
				End If
				_iPageNumber += 1
				_stbCurrentPage.Append(sHead)
				_iCurrPageHeight += iPageHead

				iPageContent = 0
				' Available height is the page height less what is used and the footer. For
				' example, 210 − 60 header − 40 footer leaves 110 for lines.
				_stbCurrentPage.Append(
					GetLines(_decPageHeight - _iCurrPageHeight - iPageFoot, iPageContent, typConnection))
				_iCurrPageHeight += iPageContent
				iPageContent = 0


				' Notes start only after every line is placed, and extra charges only after the
				' notes are finished, so sections never interleave on a page.
				If _bMoreToCome = False Then
					_stbCurrentPage.Append(
						GetNotes(_decPageHeight - _iCurrPageHeight - iPageFoot, iPageContent, typConnection))
					_iCurrPageHeight += iPageContent
					iPageContent = 0
				End If

				If _bMoreToCome = False Then
					_stbCurrentPage.Append(
						GetExtraChargeLines(_decPageHeight - _iCurrPageHeight - iPageFoot, iPageContent, typConnection))
					_iCurrPageHeight += iPageContent
					iPageContent = 0
				End If

				_stbCurrentPage.Append(GetFooter(iPageFoot, typConnection))
			Loop

			ReDim Preserve _sPages(_sPages.Length)
			_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

			' Page tokens are filled once the total is known. With three pages, page 2 gets
			' %PageNo% 2 and %NumPages% 3.
			For iCount = 0 To _sPages.Length - 1
				_stbCurrentPage = New StringBuilder(_sPages(iCount))
				_stbCurrentPage.Replace("%PageNo%", iCount + 1)
				_stbCurrentPage.Replace("%NumPages%", _sPages.Length)
				_sPages(iCount) = _stbCurrentPage.ToString
			Next
			' Images are collected from the first page only.
			clsPrinting.GetPrintingImages(_sPages(0), _hstImages, typConnection)
			objPreview = New Print_Preview.PrintPreview(False)
			' Superusers get the preview in editing mode.
			If typConnection.chlHandler.SecurityObject.IsSuperUser = True Then objPreview.EditingMode = True
			If bPreview = True Then
				objPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
			End If
			Dim sTextField As String = ""

			If _bDespatchDocket = True Then
				sTextField = "DespatchDocketPrinted"
			Else
				sTextField = "PickingSlipPrinted"
			End If

			' Runs whether or not a preview was shown, so batch printing also marks the credit.
			' The despatch setting picks which column is set.
			clsPurchaseCredit.UpdatePrintedFlag(_typPurchaseCredit.ID, sTextField, typConnection, ePurchaseCreditStatus.NoChange)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		' Returns the pages built so far, even after an error was handled.
		Return _sPages
	End Function

	''' <summary>
	''' Fills the DOCUMENT_HEADER template with company, charged party, receiver and credit fields.
	''' The template height comes back through iSectionHeight.
	''' </summary>
	Private Function GetHeader(ByRef iSectionHeight As Integer, ByVal typConnection As Interfaces.IConnectionVars) As String
		GetHeader = ""
		Try
			Dim stbPage As New StringBuilder
			Dim sCompanyAddress, sDestinationDetails, sChargedDetails As String
			Dim sChargedCode As String = ""
			Dim sUserName As String = ""
			Dim sCopyType As String = ""
			Dim iHeaderHeight As Decimal = Nothing
			Dim lTemp As Long
			Dim typUser As New clsUser()
			Dim typAddress As New cls_Address()
			sCompanyAddress = ""
			sDestinationDetails = ""
			sChargedDetails = ""

			With _typPurchaseCredit

				' The charged party is the customer when Charged says Customer, and the supplier
				' in every other case; its postal address is read into typAddress.
				If .Charged = ePurchaseCreditCharged.Customer Then
					sChargedCode = .Customer.DebtorNo
					sChargedDetails = .Customer.DebtorName
					clsAddress.GetAddress(typConnection, .Customer.PostalAddressID, typAddress)

				Else
					sChargedCode = .Supplier.Code
					sChargedDetails = .Supplier.Name
					clsAddress.GetAddress(typConnection, .Supplier.PostalAddressID, typAddress)

				End If

			End With

			' With the WMS module installed, addresses show the state description; otherwise they
			' show the state code.
			If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.LANTAVIA_WMS, typConnection, False) = True Then
				With _typCompanyInfo.PostalAddress
					sCompanyAddress = .Address & vbNewLine & .Suburb & " " & ._StateDescription & " " & .Postcode & vbNewLine
				End With

				sChargedDetails &= vbNewLine
				With typAddress
					sChargedDetails &= .Address & vbNewLine & .Suburb & " " & ._StateDescription & " " & .Postcode
				End With

				sDestinationDetails = _typPurchaseCredit.ReceiverName & vbNewLine
				With _typPurchaseCredit.ReceiverAddress
					sDestinationDetails &= .Address & vbNewLine & .Suburb & " " & ._StateDescription & " " & .Postcode
				End With
			Else
				With _typCompanyInfo.PostalAddress
					sCompanyAddress = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode & vbNewLine
				End With

				sChargedDetails &= vbNewLine
				With typAddress
					sChargedDetails &= .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
				End With

				sDestinationDetails = _typPurchaseCredit.ReceiverName & vbNewLine
				With _typPurchaseCredit.ReceiverAddress
					sDestinationDetails &= .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
				End With
			End If

			' iHeaderHeight receives the format's NumField2 through the optional ByRef parameter;
			' 0 keeps the default page height of 210.
			stbPage.Append(GetReportXML("DOCUMENT_HEADER", iSectionHeight, typConnection, iHeaderHeight))
			If iHeaderHeight > 0 Then _decPageHeight = iHeaderHeight
			' The reprint caption appears when the printed flag for this document type is already
			' set.
			If (_bDespatchDocket And _typPurchaseCredit.DespatchDocketPrinted) Or
					(Not _bDespatchDocket And _typPurchaseCredit.PickingSlipPrinted) Then
				stbPage.Replace("%Reprint%", System.Web.HttpUtility.HtmlEncode(_sRePrinted))
			Else
				stbPage.Replace("%Reprint%", "")
			End If

			If _bDespatchDocket = True Then
				stbPage.Replace("%DocumentTitle%", typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.SP_COMPARISONTYPE_EQUAL, "Delivery Docket", SearchParam_SortByTypes.SP_SORTBYTYPE_DESCRIPTION))
			Else
				stbPage.Replace("%DocumentTitle%", typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.SP_COMPARISONTYPE_EQUAL, "Picking Slip", SearchParam_SortByTypes.SP_SORTBYTYPE_DESCRIPTION))
			End If

			' Copy type applies only to picking slips. PC_PICKING_COPY_TYPE holds a TRANSLATIONS
			' ID, and 0 or less leaves the token blank.
			If _bDespatchDocket = False Then
				lTemp = Val(_typDefaultValueVar.GetValue("PC_PICKING_COPY_TYPE", EnumReturnValue.VALUE_OBJECT))
				If lTemp > 0 Then
					sCopyType = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.SP_COMPARISONTYPE_ID, lTemp, SearchParam_SortByTypes.SP_SORTBYTYPE_DESCRIPTION)
				End If
			End If

			stbPage.Replace("%CopyType%", sCopyType)

			With _typCompanyInfo
				stbPage.Replace("%CompanyName%", System.Web.HttpUtility.HtmlEncode(.Name))
				stbPage.Replace("%CompanyAddress%", System.Web.HttpUtility.HtmlEncode(sCompanyAddress))
				stbPage.Replace("%TelephoneNo%", System.Web.HttpUtility.HtmlEncode(.TelephoneNo))
				stbPage.Replace("%FaxNumber%", System.Web.HttpUtility.HtmlEncode(.FaxNo))
				stbPage.Replace("%CompanyABN%", System.Web.HttpUtility.HtmlEncode(.ABN))
				stbPage.Replace("%WEBAddress%", System.Web.HttpUtility.HtmlEncode(.WebAddress))
			End With

			With _typPurchaseCredit
				stbPage.Replace("%CreditNo%", .CreditNo)
				stbPage.Replace("%CreditDate%", typConnection.mlpProcessor.FormatDate(.CreditDate, "DATE_Short"))
				stbPage.Replace("%PrintDate%", System.Web.HttpUtility.HtmlEncode(Today))
				If _bDespatchDocket = True Then
					stbPage.Replace("%DelDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(.DespatchDate, "DATE_Short")))
				Else
					stbPage.Replace("%DelDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(.DeliverByDate, "DATE_Short")))
				End If
				stbPage.Replace("%ChargedCode%", System.Web.HttpUtility.HtmlEncode(sChargedCode))
				stbPage.Replace("%ChargedDetails%", System.Web.HttpUtility.HtmlEncode(sChargedDetails))
				stbPage.Replace("%Reference%", System.Web.HttpUtility.HtmlEncode(.Reference))

				stbPage.Replace("%DestinationDetails%", System.Web.HttpUtility.HtmlEncode(sDestinationDetails))

				stbPage.Replace("%ReceiverContact%", System.Web.HttpUtility.HtmlEncode(.ReceiverContactName))
				stbPage.Replace("%ReceiverTelephone%", System.Web.HttpUtility.HtmlEncode(.ReceiverTelephoneNo))

				stbPage.Replace("%Instructions%", System.Web.HttpUtility.HtmlEncode(.Instructions))
				stbPage.Replace("%Reference%", System.Web.HttpUtility.HtmlEncode(.Reference))

				' GetDetails fills sUserName from a user ID. The second call overwrites it for the
				' requested-by name.
				typUser.GetDetails(.EnteredByID, "", sUserName, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
				stbPage.Replace("%EnteredByName%", System.Web.HttpUtility.HtmlEncode(sUserName))

				typUser.GetDetails(.RequestedByID, "", sUserName, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
				stbPage.Replace("%RequestedByName%", System.Web.HttpUtility.HtmlEncode(sUserName))

				stbPage.Replace("%Carrier%", System.Web.HttpUtility.HtmlEncode(_typCarrier.Code))
				stbPage.Replace("%CarrierName%", System.Web.HttpUtility.HtmlEncode(_typCarrier.Description))

				stbPage.Replace("%ConsignmentNo%", System.Web.HttpUtility.HtmlEncode(.ConsignmentRef))

				' The reason description is looked up only when a reason ID is set; otherwise the
				' token is blanked.
				If .ReasonID > 0 Then
					stbPage.Replace("%CreditReasonDesc%", System.Web.HttpUtility.HtmlEncode(typConnection.prmParameters.GetParamID("PURCHASE_CREDIT_REASON", SearchParam_Types.SP_COMPARISONTYPE_ID, .ReasonID, SearchParam_SortByTypes.SP_SORTBYTYPE_DESCRIPTION)))
				Else
					stbPage.Replace("%CreditReasonDesc%", "")
				End If

				' The original order number is read only when the credit is linked to a purchase
				' order.
				If .PurchaseOrderID > 0 Then
					Dim purchaseOrder As cls_PurchaseOrder = clsPurchaseOrder.GetPurchaseOrder(.PurchaseOrderID, typConnection, True)
					stbPage.Replace("%OriginalPurchaseOrder%", System.Web.HttpUtility.HtmlEncode(purchaseOrder.OrderNo))
				Else
					stbPage.Replace("%OriginalPurchaseOrder%", "")
				End If

				GetHeader = stbPage.ToString
			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Fills the footer template and returns it. Totals show only when no section asked for another
	''' page.
	''' </summary>
	Private Function GetFooter(ByRef iSectionHeight As Integer, ByVal typConnection As Interfaces.IConnectionVars) As String
		GetFooter = ""
		Try
			Dim stbPage As New StringBuilder
			Dim sFooterXML As String = ""
			Dim sDestinationDetails As String = ""
			Dim dTotalAmount As Decimal

			If _bDespatchDocket Then
				sFooterXML = GetReportXML("DOCUMENT_FOOTER_DD", iSectionHeight, typConnection)
				' An empty despatch footer falls back to the general footer, and that second
				' lookup also sets iSectionHeight.
				If sFooterXML = "" Then sFooterXML = GetReportXML("DOCUMENT_FOOTER", iSectionHeight, typConnection)
			Else
				sFooterXML = GetReportXML("DOCUMENT_FOOTER", iSectionHeight, typConnection)
			End If

			stbPage.Append(sFooterXML)

			sDestinationDetails = _typPurchaseCredit.ReceiverName & vbNewLine
			If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.LANTAVIA_WMS, typConnection, False) = True Then
				With _typPurchaseCredit.ReceiverAddress
					sDestinationDetails &= .Address & vbNewLine & .Suburb & " " & ._StateDescription & " " & .Postcode
				End With
			Else
				With _typPurchaseCredit.ReceiverAddress
					sDestinationDetails &= .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
				End With
			End If
			stbPage.Replace("%DestinationDetails%", System.Web.HttpUtility.HtmlEncode(sDestinationDetails))

			stbPage.Replace("%Instructions%", System.Web.HttpUtility.HtmlEncode(_typPurchaseCredit.Instructions))
			' Pages before the last blank every amount and show the continued caption in place of
			' the total.
			If _bMoreToCome = True Then
				stbPage.Replace("%SubTotal%", "")
				stbPage.Replace("%ExtraCharges%", "")
				stbPage.Replace("%SubTotalExtras%", "")
				stbPage.Replace("%TaxAmount%", "")
				stbPage.Replace("%TotalAmount%", System.Web.HttpUtility.HtmlEncode(_sContinued))
			Else
				With _typPurchaseCredit
					stbPage.Replace("%SubTotal%", typConnection.mlpProcessor.FormatNumber(.SubTotal, "Currency"))
					stbPage.Replace("%ExtraCharges%", typConnection.mlpProcessor.FormatNumber(.TotalExtraCharges, "Currency"))
					' Subtotal with extras is the sum of the two values; for example, 100 + 15
					' gives 115.
					dTotalAmount = .SubTotal + .TotalExtraCharges
					stbPage.Replace("%SubTotalExtras%", typConnection.mlpProcessor.FormatNumber(dTotalAmount, "Currency"))
					stbPage.Replace("%TaxAmount%", typConnection.mlpProcessor.FormatNumber(.Tax, "Currency"))
					stbPage.Replace("%TotalAmount%", typConnection.mlpProcessor.FormatNumber(.TotalAmount, "Currency"))
				End With
			End If


			GetFooter = stbPage.ToString

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Appends credit lines, their batch rows and their line notes until the height runs out,
	''' starting at _iLineCounter. The height used comes back through iSectionHeight.
	''' </summary>
	Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As Interfaces.IConnectionVars) As String
		GetLines = ""
		Try
			Dim stbPage As New StringBuilder
			Dim iPosition As Integer
			Dim sLineXML As String = ""
			Dim iLineHeight As Integer
			Dim sBatchLineXML As String = ""
			Dim iBatchLineHeight As Integer
			Dim sLineNotesXML As String = ""
			Dim iLineNotesHeight As Integer
			Dim iBeginNoteChar As Integer
			Dim iMaxNoteChar As Integer
			Dim sLineNotesPerLine As String = ""
			Dim sNotes As String = ""
			Dim dcNumberLines As Decimal

			Dim sProductName As String = ""
			Dim dcTextTop As Double
			Dim szText As SizeF = Nothing
			Dim fntText As Font
			Dim dcWrapWidth As Double
			' The description wrap is measured in millimetres with Arial 10 at a wrap width of 72.
			Dim bgrGraphics As BrickGraphics = New PrintingSystem().Graph

			bgrGraphics.PageUnit = DevExpress.Drawing.DXGraphicsUnit.Millimeter
			fntText = New Font("Arial", 10, FontStyle.Regular)
			dcWrapWidth = 72

			' Positions start at the height already used, so each row's %LineY1% is measured from
			' the top of the page.
			iPosition = _iCurrPageHeight

			If _bDespatchDocket Then
				' Get the despatch docket details
				sLineXML = GetReportXML("LINE_DETAILS_DD", iLineHeight, typConnection)
				sBatchLineXML = GetReportXML("BATCH_LINE_DETAILS_DD", iBatchLineHeight, typConnection)
			Else
				sLineXML = GetReportXML("LINE_DETAILS_PS", iLineHeight, typConnection)
				sBatchLineXML = GetReportXML("BATCH_LINE_DETAILS_PS", iBatchLineHeight, typConnection)
			End If

			' Then get the default if any are empty
			If sLineXML = "" Then sLineXML = GetReportXML("LINE_DETAILS", iLineHeight, typConnection)
			If sBatchLineXML = "" Then sBatchLineXML = GetReportXML("BATCH_LINE_DETAILS", iBatchLineHeight, typConnection)
			' Line notes have a single template, shared by both document types.
			sLineNotesXML = GetReportXML("LINE_NOTES", iLineNotesHeight, typConnection)


			For _iLineCounter = _iLineCounter To _dtvLines.Count - 1
				If iAvailable < iLineHeight Then
					_bMoreToCome = True
					Exit For
				Else
					' The template is appended first, and its tokens are then replaced across the
					' whole buffer. This works because earlier rows had their tokens replaced
					' before the next template was added.
					stbPage.Append(sLineXML)
					With _dtvLines(_iLineCounter)
						' Only lines with a despatched quantity above zero get their values
						' filled.
						If .Item("QtyDespatched") > 0 Then

							Dim dcLineHeight As Double = 0
							Dim index As Integer = 0
							sProductName = .Item("ProductDesc").ToString()


							' Height grows by one line height for the first description row and by
							' 3 for each further row; with a line height of 5 and three rows, it
							' ends at 11. If index is still 0 after GetWrapText, the loop stops at
							' once.
							While index < sProductName.Length And Not _bMoreToCome

								If dcLineHeight = 0 Then
									dcLineHeight += iLineHeight
								Else
									dcLineHeight += 3
								End If

								dcTextTop = dcLineHeight
								GetWrapText(szText,
											sProductName,
											dcWrapWidth,
											dcTextTop,
											bgrGraphics,
											fntText,
											index)

								If index = 0 Then Exit While

								' If text remains and less than one line height would be left, the
								' page ends here. The line counter is not advanced, so this line
								' starts again on the next page.
								If index < sProductName.Length AndAlso iAvailable - dcLineHeight < iLineHeight Then
									_bMoreToCome = True
									Exit For
								End If
							End While

							' An empty description still reserves one line height.
							If dcLineHeight = 0 Then
								dcLineHeight = iLineHeight
							End If

							stbPage.Replace("%LineHeight%", dcLineHeight)

							' A line resumed from the previous page shows the continued caption in
							' QtyDespatched and a blank QtyCredited.
							If _bLineContinued Then
								stbPage.Replace("%QtyCredited%", "")
								stbPage.Replace("%QtyDespatched%", System.Web.HttpUtility.HtmlEncode(_sContinued))
								_bLineContinued = False
							Else
								stbPage.Replace("%QtyCredited%", typConnection.mlpProcessor.FormatNumber(.Item("QtyCredited"), "Decimal"))
								stbPage.Replace("%QtyDespatched%", typConnection.mlpProcessor.FormatNumber(.Item("QtyDespatched"), "Decimal"))
							End If
							stbPage.Replace("%LineY1%", iPosition)
							stbPage.Replace("%LineNo%", System.Web.HttpUtility.HtmlEncode(.Item("LineNumber").ToString()))
							stbPage.Replace("%ProductCode%", System.Web.HttpUtility.HtmlEncode(.Item("ProductCode").ToString()))
							stbPage.Replace("%ProductDescription%", System.Web.HttpUtility.HtmlEncode(.Item("ProductDesc").ToString()))
							stbPage.Replace("%ProductShortDescription%", System.Web.HttpUtility.HtmlEncode(.Item("ProductShortDesc").ToString()))
							stbPage.Replace("%UnitOfMeasure%", System.Web.HttpUtility.HtmlEncode(.Item("ProductUOMCode").ToString()))

							' Position and remaining space advance by the base line height.
							iPosition += iLineHeight
							iAvailable -= iLineHeight

							iSectionHeight += iLineHeight

							' Restricts the batch view to this line's batches.
							_dtvBatches.RowFilter = "PurchaseCreditLineID = " & .Item("ID")

							If _dtvBatches.Count > 0 Then
								' Resumes at _iBatchLineCounter. If the page fills, the index
								' stays on the first unprinted batch, and _bLineContinued makes
								' the next page repeat the parent row with the continued caption.
								For _iBatchLineCounter = _iBatchLineCounter To _dtvBatches.Count - 1
									If iAvailable < iBatchLineHeight Then
										_bMoreToCome = True
										_bLineContinued = True
										Exit For
									Else
										stbPage.Append(sBatchLineXML)
										With _dtvBatches(_iBatchLineCounter)
											stbPage.Replace("%LineY1%", iPosition)
											stbPage.Replace("%QtyCredited%", typConnection.mlpProcessor.FormatNumber(.Item("QtyCredited"), "Decimal"))
											stbPage.Replace("%QtyDespatched%", typConnection.mlpProcessor.FormatNumber(.Item("QtyDespatched"), "Decimal"))
											stbPage.Replace("%BatchNo%", System.Web.HttpUtility.HtmlEncode(.Item("SerialBatch").ToString()))
											stbPage.Replace("%BatchNo%", System.Web.HttpUtility.HtmlEncode(.Item("SerialBatch").ToString()))

											If IsDBNull(.Item("UseByDate")) = False Then
												stbPage.Replace("%UseByDate%", typConnection.mlpProcessor.FormatDate(.Item("UseByDate"), "DATE_Short"))
											Else
												stbPage.Replace("%UseByDate%", "")
											End If

											If IsDBNull(.Item("MfgDate")) = False Then
												stbPage.Replace("%MfgDate%", typConnection.mlpProcessor.FormatDate(.Item("MfgDate"), "DATE_Short"))
											Else
												stbPage.Replace("%MfgDate%", "")
											End If

											stbPage.Replace("%GradeCode%", System.Web.HttpUtility.HtmlEncode(.Item("GradeCode").ToString()))
											stbPage.Replace("%BinCode%", System.Web.HttpUtility.HtmlEncode(.Item("BinLocationCode").ToString()))
											iPosition += iBatchLineHeight
											iAvailable -= iBatchLineHeight

											iSectionHeight += iBatchLineHeight
										End With
									End If
								Next
							End If

							sNotes = Trim(.Item("Notes").ToString)

							iBeginNoteChar = 1
							iMaxNoteChar = 85

							If Len(sNotes) > 0 Then
								' Rows needed are the note length divided by 85, rounded up: 200
								' characters gives 2.35, so 3 rows, and 170 gives exactly 2.
								dcNumberLines = Len(sNotes) / iMaxNoteChar

								If Fix(dcNumberLines) < dcNumberLines Then
									dcNumberLines = Fix(dcNumberLines) + 1
								Else
									dcNumberLines = Fix(dcNumberLines)
								End If

								' All note rows of a line must fit together; otherwise the page
								' ends and the line resumes on the next page.
								If iAvailable < iLineNotesHeight * dcNumberLines Then
									_bMoreToCome = True
									_bLineContinued = True
									Exit For
								End If

								Do While Len(sNotes) > 0
									' Cuts the notes into 85-character pieces; 200 characters
									' gives pieces of 85, 85 and 30.
									sLineNotesPerLine = Mid(sNotes, iBeginNoteChar, iMaxNoteChar)
									sNotes = Mid(sNotes, iMaxNoteChar + 1)

									If sLineNotesPerLine <> "" Then
										stbPage.Append(sLineNotesXML)
										stbPage.Replace("%LineY1%", iPosition)
										stbPage.Replace("%LineNotes%", System.Web.HttpUtility.HtmlEncode(sLineNotesPerLine))
										iSectionHeight += iLineNotesHeight
										iPosition += iLineNotesHeight
										iAvailable -= iLineNotesHeight
									End If
								Loop
							End If

							' Once a break has been requested, the loop stops after this line's
							' batches and notes, leaving the counters on this line.
							If _bMoreToCome = True Then
								Exit For
							End If
						End If
					End With
					' A completed line resets the batch index, so the next line's batches start at
					' 0.
					_iBatchLineCounter = 0

				End If

			Next

			Return stbPage.ToString

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Appends extra-charge rows from _iExtraChargeLineCounter until the height runs out.
	''' </summary>
	Private Function GetExtraChargeLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As Interfaces.IConnectionVars) As String
		GetExtraChargeLines = ""
		Try
			Dim stbPage As New StringBuilder
			Dim sExtraChargeXML As String = ""
			Dim iExtraChargeHeight As Integer
			Dim iPosition As Integer = _iCurrPageHeight
			sExtraChargeXML = GetReportXML("EXTRA_CHG_DETAILS", iExtraChargeHeight, typConnection)
			' On a fresh start with charges present and room for more than two rows, one blank row
			' is reserved as a gap. For example, 20 available at height 5 gives 4 > 2, so the gap
			' is added.
			If _bLineContinued = False Then
				If _dtsExtraCharges.Tables(0).Rows.Count > 0 AndAlso iAvailable / iExtraChargeHeight > 2 Then
					iPosition += iExtraChargeHeight
					iAvailable -= iExtraChargeHeight
					iSectionHeight += iExtraChargeHeight
				End If
			End If


			For _iExtraChargeLineCounter = _iExtraChargeLineCounter To _dtsExtraCharges.Tables(0).Rows.Count - 1
				If iAvailable < iExtraChargeHeight Then
					_bMoreToCome = True
					_bLineContinued = True
					Exit For
				Else
					stbPage.Append(sExtraChargeXML)
					With _dtsExtraCharges.Tables(0).Rows(_iExtraChargeLineCounter)
						stbPage.Replace("%LineY1%", iPosition)
						stbPage.Replace("%ChargeCode%", System.Web.HttpUtility.HtmlEncode(.Item("ChargeCode").ToString()))
						stbPage.Replace("%ChargeDescription%", System.Web.HttpUtility.HtmlEncode(.Item("ChargeDesc").ToString()))
						stbPage.Replace("%Tax%", typConnection.mlpProcessor.FormatNumber(.Item("Tax"), "Currency"))
						stbPage.Replace("%ChargeTotal%", typConnection.mlpProcessor.FormatNumber(.Item("ChargeTotal"), "Currency"))
						' The line total adds tax to the charge; for example, 20 + 2 gives 22.
						stbPage.Replace("%LineTotal%", typConnection.mlpProcessor.FormatNumber(.Item("ChargeTotal") + .Item("Tax"), "Currency"))
					End With
					iPosition += iExtraChargeHeight
					iAvailable -= iExtraChargeHeight
					iSectionHeight += iExtraChargeHeight
				End If

				If _bMoreToCome = True Then
					Exit For
				End If
			Next
			Return stbPage.ToString
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Prints the credit's notes as a titled block, resuming from _iNoteCharStart on later pages.
	''' It returns an empty string and uses no height when nothing is left.
	''' </summary>
	Private Function GetNotes(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As Interfaces.IConnectionVars) As String
		GetNotes = ""
		Try
			Dim stbPage As New StringBuilder
			Dim sNotesXML As String = ""
			Dim iNotesHeight As Integer
			Dim iMaxNoteChar As Integer
			Dim iPosition As Integer
			Dim iCharsToProcess As Integer
			Dim iExtraChars As Integer
			Dim sNotesToProcess As String = ""
			Dim sNotesPerLine As String = ""


			iMaxNoteChar = 85
			iPosition = _iCurrPageHeight
			sNotesToProcess = Trim(Mid(_typPurchaseCredit.Notes, _iNoteCharStart))
			If Len(sNotesToProcess) = 0 Then
				Return ""
			Else
				sNotesXML = GetReportXML("NOTES_HEADER", iNotesHeight, typConnection)
				' Gets a row count for the remaining notes.
				Dim dcNumberLines As Decimal = GetNumberLines(sNotesToProcess, vbNewLine, iMaxNoteChar, typConnection)
				If _bLineContinued = False Then


					If Len(sNotesToProcess) > 0 Then

						' A first-time title needs room for more than three header rows. A blank
						' row comes first and then the title: with height 4 and 20 available, 5 >
						' 3, and the title lands 4 down after 8 units are used. Without that room,
						' rows start without a title.
						If iAvailable / iNotesHeight > 3 Then
							iPosition += iNotesHeight
							iSectionHeight += iNotesHeight
							iAvailable -= iNotesHeight

							stbPage.Append(sNotesXML)
							stbPage.Replace("%LineY1%", iPosition)
							stbPage.Replace("%NotesTitle%", System.Web.HttpUtility.HtmlEncode("Notes:"))

							iPosition += iNotesHeight
							iSectionHeight += iNotesHeight
							iAvailable -= iNotesHeight
						End If
					End If
				Else
					' A resumed block prints a continuation title at the top, using one row.
					stbPage.Append(sNotesXML)
					stbPage.Replace("%LineY1%", iPosition)
					stbPage.Replace("%NotesTitle%", System.Web.HttpUtility.HtmlEncode("Notes (cont...):"))

					iPosition += iNotesHeight
					iSectionHeight += iNotesHeight
					iAvailable -= iNotesHeight
				End If

				_bLineContinued = False

				' Rows use the NOTES template, so iNotesHeight now holds that template's height.
				sNotesXML = GetReportXML("NOTES", iNotesHeight, typConnection)

				Do While Len(sNotesToProcess) > 0
					' When no room remains, the loop stops; _iNoteCharStart already points at the
					' next row's text.
					If iAvailable < iNotesHeight Then
						_bMoreToCome = True
						_bLineContinued = True
						Exit Do
					Else
						' GetEndLine gives the characters to print and the separator characters to
						' skip. The start position moves past both, and the remainder is taken
						' again from the full notes text.
						iCharsToProcess = GetEndLine(sNotesToProcess, vbNewLine, iMaxNoteChar, iExtraChars, typConnection)
						sNotesPerLine = Left(sNotesToProcess, iCharsToProcess)
						_iNoteCharStart = _iNoteCharStart + (iCharsToProcess + iExtraChars)
						sNotesToProcess = Trim(Mid(_typPurchaseCredit.Notes, _iNoteCharStart))
						If sNotesPerLine <> "" Then
							stbPage.Append(sNotesXML)
							stbPage.Replace("%LineY1%", iPosition)
							stbPage.Replace("%Notes%", System.Web.HttpUtility.HtmlEncode(sNotesPerLine))
							iPosition += iNotesHeight
							iSectionHeight += iNotesHeight
							iAvailable -= iNotesHeight
						End If
					End If
				Loop
				Return stbPage.ToString()
			End If


		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Looks up a cached format by code and returns its TextField4 template. NumField1 becomes the
	''' section height and NumField2 the page height. A missing code returns an empty string and
	''' leaves both ByRef values unchanged, and callers use the empty string to fall back to a
	''' default format.
	''' </summary>
	Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, ByVal typConnection As Interfaces.IConnectionVars,
								   Optional ByRef iPageHeight As Integer = 0) As String
		GetReportXML = ""
		Try
			Dim typParam As cls_Param

			typParam = _hstPrintFormats(sReportName)
			If typParam Is Nothing = False Then
				GetReportXML = typParam.TextField4
				iSectionHeight = typParam.NumField1
				iPageHeight = typParam.NumField2
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Counts printed rows for a text, breaking at sStrChar or at iMaxLength characters. For
	''' example, 200 characters with no break and a maximum of 85 gives row 1, then 115 left, row 2,
	''' then 30 left, row 3, so 3; exactly 170 characters gives 2.
	''' </summary>
	Private Function GetNumberLines(sStr As String, sStrChar As String, iMaxLength As Integer, typConnection As Interfaces.IConnectionVars) As Integer
		GetNumberLines = 0
		Try
			Dim iPos As Integer
			iPos = 0

			Do While Len(sStr) > 0
				iPos = InStr(sStr, sStrChar)   ' If there are no carriage returns move through the string by the maximum amount that can be printed on a line

				If iPos = 0 Then iPos = iMaxLength
				If iPos > iMaxLength Then iPos = iMaxLength

				If iPos > Len(sStr) Then iPos = Len(sStr) + 1
				GetNumberLines += 1
				If Len(sStr) < iMaxLength Then Exit Do

				sStr = Mid(sStr, iPos + 1)

			Loop

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return GetNumberLines

		End Try
	End Function

	''' <summary>
	''' Returns how many characters the next row takes and, through iIncPos, how many separator
	''' characters follow it. A break within the first iMaxLength characters returns its position
	''' with iIncPos 1.
	''' </summary>
	Private Function GetEndLine(sStr As String, sStrChar As String, iMaxLength As Integer, ByRef iIncPos As Integer, typConnection As Interfaces.IConnectionVars) As Integer
		GetEndLine = 0
		Dim iPos As Integer

		Try

			iPos = InStr(sStr, sStrChar)

			' If there are no carriage returns move through the string by the maximum amount that can be printed on a line
			If iPos > Len(sStr) Or iPos = 0 Then iPos = Len(sStr)

			' Text longer than a row is cut at the last space within the first iMaxLength
			' characters, with nothing to skip. For example, 120 characters whose last space in
			' the first 85 is at 80 returns 80; with no space there, InStrRev returns 0.
			If iPos > iMaxLength Then
				iPos = iMaxLength
				iIncPos = 0
				iPos = InStrRev(Left(sStr, iMaxLength), " ")
			Else
				iIncPos = 1
			End If

			If iPos < 0 Then iPos = 0

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return iPos

		End Try

		Return iPos

	End Function
End Class
