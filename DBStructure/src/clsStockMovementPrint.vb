' Builds the paginated print job for one stock movement or transfer and sends it to the print
' preview window or straight to a printer. PrintStockMovement sets the shared pick, transfer and
' reprint flags. The private constructor then loads the movement, its lines, both warehouses and
' the cached print-format templates, and runs the bin-detail query. PrintDocument builds one page
' at a time: GetHeader and GetFooter fill the header and footer templates, and GetLines, with
' GetBatchBinLines for batch rows, fills the height left over; _iLineCounter and
' _iBatchLineCounter let each page resume where the last one stopped. Every template and its
' heights come from GetReportXML, which reads the format table the constructor chose, so the
' constructor must finish before any section is built.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports System.Text
Imports System.Web.HttpUtility
Imports LANTAVIA.Enums
Imports AdvancedTextBox

''' <summary>
''' The constructor is private, so instances are created only inside PrintStockMovement. Each print
''' gets a fresh instance, so page counters and builders start at zero, while the Shared fields
''' carry their values from one print to the next.
''' </summary>
Public Class clsStockMovementPrint : Implements IDisposable
    Const dLandscapePageHeight As Double = 210
	''' <summary>
	''' Page height used to work out how much room is left for lines. GetHeader replaces this
	''' default whenever the header format supplies a nonzero page height.
	''' </summary>
	Private _decPageHeight As Double = 297
	Private _sCompanyName As String
	''' <summary>
	''' Markup of the page being built. PrintDocument moves it into _sPages at each page break and
	''' starts a new builder; the page-numbering and copy steps also reuse it as scratch space.
	''' </summary>
	Private _stbCurrentPage As New StringBuilder
	Private _sPages() As String
	''' <summary>
	''' Counts the pages started in this build. Only whether it is above zero matters: it tells
	''' PrintDocument there is a finished page to store before starting the next.
	''' </summary>
	Private _iPageNumber As Integer
	Private _lCurrentID As Long
	''' <summary>
	''' Index of the next row GetLines should print. It is also the For counter, so after a page
	''' break it still points at the row that did not fit, or whose batch rows overflowed, and the
	''' next page resumes there.
	''' </summary>
	Private _iLineCounter As Integer
	''' <summary>
	''' Index of the next batch/bin row of the current movement line. It keeps its value across a
	''' page break when batch rows overflow, and returns to zero once all of a line's batch rows are
	''' printed.
	''' </summary>
	Private _iBatchLineCounter As Integer
	''' <summary>
	''' True when a movement line's batch rows were split across pages; GetFooter then appends the
	''' translated continued text.
	''' </summary>
	Private _bLineContinued As Boolean
	''' <summary>
	''' Set by GetLines or GetBatchBinLines when the remaining height runs out. PrintDocument keeps
	''' starting new pages while it is True.
	''' </summary>
	Private _bMoreToCome As Boolean
	''' <summary>
	''' Height already used on the current page, measured from the top. GetLines uses it as the
	''' starting Y position for line templates.
	''' </summary>
	Private _iCurrPageHeight As Integer
	''' <summary>
	''' Images collected from the finished page markup and passed to the preview window or printer.
	''' </summary>
	Private _hstImages As New Hashtable
	Private _typCompanyInfo As cls_CompanyInfo
	Private _typFromWarehouse As cls_WMS_Warehouse
	Private _typToWarehouse As cls_WMS_Warehouse
    Private _typStockMovement As cls_StockMovement
    ''' <summary>
    ''' Shared and created only once, so the stock movement default values are loaded only on the
    ''' first print.
    ''' </summary>
    Private Shared _typMovementDefaults As clsDefaultValueVar
    Private _dtsMovementLines As DataSet
    Private _dtvBinDetails As DataView
    Private _dtvProdBinDetails As DataView
    ''' <summary>
    ''' These flags are Shared. PrintStockMovement sets pick, transfer and reprint before
    ''' constructing the instance, and every section builder reads them to choose its template and
    ''' title.
    ''' </summary>
    Private Shared _bPick As Boolean
    Private Shared _bTransfer As Boolean
    Private Shared _bReprint As Boolean
    ''' <summary>
    ''' Chooses the layout in which each batch/bin row prints as a product line of its own, instead
    ''' of a product line followed by batch sub-rows. PrintDocument sets it from the movement
    ''' defaults, and GetLines clears it when no bin rows exist.
    ''' </summary>
    Private Shared _bBatchBinOnProductLine As Boolean
    ''' <summary>
    ''' Translated continued text that is appended to a footer when a line is split over pages.
    ''' </summary>
    Private _sContinued As String
	''' <summary>
	''' Format table, mapping a template code to its parameter, that GetReportXML reads. The
	''' constructor points it at the standard formats.
	''' </summary>
	Private Shared _hstPrintFormats As Hashtable
	''' <summary>
	''' Together with _dteLastUpdated, records which language and which last-change time the cached
	''' formats were loaded for, so the constructor can tell when to reload them.
	''' </summary>
	Private Shared _lLastLanguageID As Long
	Private Shared _dteLastUpdated As Date
	Private _hstStandardFormats As Hashtable
	Private _hstAlternativeFormats As Hashtable
	Private _dteAltLastUpdated As Date
	Private _lAltCurrentLanguageID As Long
	Private _typPrintField As cls_Param
	Private _typAltFormatLink As cls_Param
	Private _typAltFormat As cls_Param
	Private _lAltFieldID As Long
	Private _lAltFormatID As Long
	Private _sFormatName As String
	''' <summary>
	''' Returns the same table that PrintDocument fills, not a copy of it.
	''' </summary>
	Public ReadOnly Property Images As Hashtable
		Get
			Return _hstImages
		End Get
	End Property
	''' <summary>
	''' Entry point. A movement counts as a transfer when its from and to warehouses differ, and
	''' that decides the templates, the document title and whether copy sets are made. Preview is
	''' always requested, but when printer settings are given the pages go straight to that printer.
	''' Errors go to the connection's handler and are not rethrown.
	''' </summary>
	Public Shared Sub PrintStockMovement(ByVal lStockMovementID As Long, ByVal bPick As Boolean,
											ByVal typConnection As IConnectionVars, Optional ByVal bReprint As Boolean = False,
											Optional ByVal pstPrinterSettings As Drawing.Printing.PrinterSettings = Nothing)
		Try
			Dim typStockMovement As cls_StockMovement = clsStockMovement.GetStockMovement(lStockMovementID, typConnection)
			' For example, warehouse 4 to warehouse 4 gives False, a movement within one
			' warehouse; warehouse 4 to warehouse 7 gives True.
			_bTransfer = Not (typStockMovement.FromWarehouseID = typStockMovement.ToWarehouseID)
			_bPick = bPick
			_bReprint = bReprint
			Dim objOrder As New clsStockMovementPrint(typStockMovement, typConnection)
			objOrder.PrintDocument(True, typConnection, pstPrinterSettings)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub
	''' <summary>
	''' Gathers everything the section builders need. Any exception goes to the error handler and is
	''' not rethrown, so fields after the failing step stay unset.
	''' </summary>
	Private Sub New(ByVal typStockMovement As cls_StockMovement, ByVal typConnection As IConnectionVars)
		Try
			_sCompanyName = typConnection.prmParameters.GetParamID("SYS_PREFERENCES", SearchParam_Types.SimpleSearch, "TITLE")
			_typStockMovement = typStockMovement
            ' GetBinDetails later replaces this dataset with one from its own query for the same
            ' movement ID.
            _dtsMovementLines = clsStockMovementLine.GetStockMovementLines(typStockMovement, typConnection)
            _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
			_typFromWarehouse = clsWarehouse.GetWarehouse(typConnection, typStockMovement.FromWarehouseID, True, False)
			' The warehouse's own Address object is handed to GetAddress, and GetHeader formats it
			' later.
			clsAddress.GetAddress(typConnection, _typFromWarehouse.AddressID, _typFromWarehouse.Address)
			_typToWarehouse = clsWarehouse.GetWarehouse(typConnection, typStockMovement.ToWarehouseID, True, False)
			clsAddress.GetAddress(typConnection, _typToWarehouse.AddressID, _typToWarehouse.Address)
			If _typMovementDefaults Is Nothing Then
				_typMovementDefaults = New clsDefaultValueVar(typConnection, "STOCK_MOVEMENT")
			End If
			' The format table is loaded when none is held or the language has changed. Otherwise
			' it is reloaded only if the format parameter changed after the cached timestamp.
			' _hstStandardFormats is an instance field, so it is Nothing on every new instance and
			' the first branch runs.
			If _hstStandardFormats Is Nothing Or _lLastLanguageID <> sysInfo.CurrentLanguageID Then
				_hstStandardFormats = LoadPrintFormat("STOCK_MOVEMENT_PRINT_FORMAT", _dteLastUpdated, _lLastLanguageID, typConnection)
			Else
				If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "STOCK_MOVEMENT_PRINT_FORMAT", typConnection) Then
					_hstStandardFormats = LoadPrintFormat("STOCK_MOVEMENT_PRINT_FORMAT", _dteLastUpdated, _lLastLanguageID, typConnection)
				End If
			End If
			' From here on, GetReportXML looks up templates through the shared table.
			_hstPrintFormats = _hstStandardFormats
            GetBinDetails(typConnection)
            ' Translated text for split lines, used by GetFooter.
            _sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.SimpleSearch, "(Cont.)")

        Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub
	''' <summary>
	''' Returns a table of format parameters keyed by their Code column. Through its ByRef arguments
	''' it also returns the newest LastUpdated value among them and the language ID now in effect.
	''' An empty parameter set gives an empty table but still records the language; a data error is
	''' reported and also gives an empty table.
	''' </summary>
	Private Function LoadPrintFormat(ByVal sParamName As String, ByRef dteLastUpdated As Date,
										ByRef lCurrentLanguageID As Long,
										ByVal typConnection As IConnectionVars) As Hashtable
		Dim hstPrintFormats As New Hashtable
		Try
            Dim dtsPrintFormats As DataSet = typConnection.prmParameters.GetParamDataset(sParamName, True, False)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPrintFormats)
                Case TrueFalseErrorType.False
                    hstPrintFormats = New Hashtable
                    Dim iPos, iRows As Integer
                    Dim typPrintFormat As cls_Param

                    iRows = dtsPrintFormats.Tables(0).Rows.Count
                    For iPos = 0 To iRows - 1
                        typPrintFormat = typConnection.prmParameters.PopulateParam(dtsPrintFormats, iPos)
                        ' A repeated Code overwrites the earlier entry, so the last row with that
                        ' code wins.
                        hstPrintFormats(dtsPrintFormats.Tables(0).Rows(iPos).Item("Code")) = typPrintFormat
                    Next iPos
                    Dim dtvPrintFormats As New DataView(dtsPrintFormats.Tables(0))
                    ' Sorting descending puts the most recently changed format in row 0. The cache
                    ' time is therefore the newest change across all formats, and a later edit to
                    ' any one of them triggers a reload.
                    dtvPrintFormats.Sort = "LastUpdated DESC"
                    dteLastUpdated = CDate(dtvPrintFormats(0).Item("LastUpdated"))
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
			lCurrentLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return hstPrintFormats
    End Function
    ''' <summary>
    ''' Reloads the movement lines, then runs a joined query giving one row per batch detail of each
    ''' line. Each row carries the product, unit, grade, from and to bin, pick sequence, and stock
    ''' on hand in both warehouses. Returns False on a data error or exception; an empty result
    ''' still sets up the views.
    ''' </summary>
    Private Function GetBinDetails(ByVal typConnection As IConnectionVars) As Boolean
        GetBinDetails = False
        Try
            Dim sSQL As String = ""
            '~~ Load Movement Line DataSet
            Dim sWhere As String = ""

            ' The ID is a Long, so concatenating it into the SQL gives a plain number.
            sWhere = " WHERE StockMovementID= " & _typStockMovement.ID & vbCrLf
            sSQL = clsStockMovementLine.GetSQL_StockMovementLine(typConnection, sWhere)
            _dtsMovementLines = typConnection.dbcConnector.GetDataSet(sSQL)

            '~~ Load Bin Details
            sSQL = " SELECT " & vbCrLf
            sSQL += " 	  SML.ID " & vbCrLf
            sSQL += " 	, SML.StockMovementID " & vbCrLf
            sSQL += " 	, SML.ProductID " & vbCrLf
            sSQL += " 	, P.Code AS ProductCode " & vbCrLf
            sSQL += " 	, P.LongDescription AS ProductDesc " & vbCrLf
            sSQL += " 	, P.ShortDescription AS ProductShortDesc " & vbCrLf
            sSQL += " 	, SML.UOMID " & vbCrLf
            sSQL += " 	, UOM.Code AS UOMCode " & vbCrLf
            sSQL += " 	, UOM.Description AS UOMDesc " & vbCrLf
            sSQL += " 	, SML.TransferQty " & vbCrLf
            sSQL += " 	, SML.SOHQuantity " & vbCrLf
            sSQL += " 	, SMB.SerialBatch " & vbCrLf
            sSQL += " 	, SMB.GradeID " & vbCrLf
            sSQL += " 	, Grade.Code AS GradeCode " & vbCrLf
            sSQL += " 	, Grade.Description As GradeDesc " & vbCrLf
            sSQL += " 	, SMB.MfgDate " & vbCrLf
            sSQL += " 	, SMB.UseByDate " & vbCrLf
            sSQL += " 	, SMB.TransferQty AS BatchTfrQty " & vbCrLf
            sSQL += " 	, SMB.SOHQuantity AS BatchSOHQty " & vbCrLf
            sSQL += " 	, SMB.FromProdWHBatchBinID " & vbCrLf
            sSQL += " 	, PWBB.BinLocationID AS FromBinLocationID " & vbCrLf
            sSQL += " 	, FBin.Code AS FromBinCode " & vbCrLf
            sSQL += " 	, FBin.Description AS FromBinDesc " & vbCrLf
            sSQL += " 	, SMB.ToBinLocationID " & vbCrLf
            sSQL += " 	, TBin.Code AS ToBinCode " & vbCrLf
            sSQL += " 	, TBin.Description AS ToBinDesc " & vbCrLf
            sSQL += " 	, FBin.PickSequenceNo " & vbCrLf
            sSQL += " 	, FPW.SOHQty AS FromWH_SOHQty " & vbCrLf
            sSQL += " 	, TPW.SOHQty AS ToWH_SOHQty " & vbCrLf
            sSQL += " FROM StockMovementLine SML " & vbCrLf
            ' LEFT JOIN keeps lines that have no batch details. Such a line gives one row with
            ' null batch and bin columns, while a line with three batch details gives three rows
            ' sharing the line ID.
            sSQL += " LEFT JOIN StockMovementBatchDetail SMB ON SMB.StockMovementLineID = SML.ID " & vbCrLf
            sSQL += " LEFT JOIN Product P ON P.ID = SML.ProductID " & vbCrLf
            sSQL += " LEFT JOIN ProdAltUOM PAU ON PAU.ID = SML.UOMID " & vbCrLf
            sSQL += " LEFT JOIN Param UOM ON UOM.ID = PAU.UOMID " & vbCrLf
            sSQL += " LEFT JOIN Param Grade ON Grade.ID = SMB.GradeID " & vbCrLf
            sSQL += " LEFT JOIN WMS_ProdWHBatchBin PWBB ON PWBB.ID = SMB.FromProdWHBatchBinID " & vbCrLf
            sSQL += " LEFT JOIN WMS_BinLocation FBin ON FBin.ID = PWBB.BinLocationID " & vbCrLf
            sSQL += " LEFT JOIN WMS_BinLocation TBin ON TBin.ID = SMB.ToBinLocationID " & vbCrLf
            sSQL += " LEFT JOIN StockMovement SM ON SM.ID = SML.StockMovementID " & vbCrLf
            ' Stock on hand is joined per product at each end of the movement, so the same
            ' warehouse figures repeat on every batch row of a line.
            sSQL += " LEFT JOIN WMS_ProdWH FPW ON FPW.WarehouseID = SM.FromWarehouseID AND FPW.ProductID = SML.ProductID " & vbCrLf
            sSQL += " LEFT JOIN WMS_ProdWH TPW ON TPW.WarehouseID = SM.ToWarehouseID AND TPW.ProductID = SML.ProductID " & vbCrLf
            sSQL = sSQL & " WHERE SML.StockMovementID = " & _typStockMovement.ID & vbCrLf

            Dim dtsPickLines As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Only an error stops here. An empty result still produces views with zero rows, and
            ' GetLines then falls back from the product-batch layout.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPickLines)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select

            ' Two views over the same table. GetBatchBinLines sets a RowFilter and Sort on
            ' _dtvBinDetails, and the separate view keeps that filter from narrowing the rows
            ' GetLines reads through _dtvProdBinDetails.
            _dtvBinDetails = New DataView(dtsPickLines.Tables(0))
            _dtvProdBinDetails = New DataView(dtsPickLines.Tables(0))

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds every page, numbers the pages, adds copy sets for transfers and hands the result to
    ''' the preview window or a printer, then returns the page markup. Each page is the header, as
    ''' many lines as fit, and the footer.
    ''' </summary>
    Private Function PrintDocument(ByVal bPreview As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal pstPrinterSettings As Drawing.Printing.PrinterSettings = Nothing) As String()
		Dim iSectionTotalHeight As Integer
		Dim iFooterHeight As Integer
		Dim iCurrPageHeight As Integer
		Try
			Dim sSectionHeader As String = ""
			' Starts with no pages; the array grows by one as each page is finished.
			_sPages = {}
			Dim bMultipleCopies As Boolean = _bTransfer

            ' The layout flag is set when the movement default for this option equals the ID of
            ' the YN1 yes/no value.
            If _typMovementDefaults.GetValue_DefaultValue("SM_PRINT_PRODUCTBATCHLINE") = Val(clsYesNoVar.GetValue(typConnection, YesNoType.YN1, ReturnTypes.ID)) Then
                _bBatchBinOnProductLine = True
            End If

            ' The header markup is built once and reused on every page. Its height comes back in
            ' iCurrPageHeight, and the call may also change _decPageHeight, so it must run before
            ' any available height is worked out.
            sSectionHeader = GetHeader(iCurrPageHeight, typConnection)
			'~~ Try and leave Footer on the final page
			GetFooter(iFooterHeight, typConnection, False)
			_bMoreToCome = True
			' Each pass builds one page. Example: with page height 297, header 60 and footer 25,
			' GetLines gets 212 units. A line that does not fit sets _bMoreToCome, and the loop
			' starts another page that resumes at _iLineCounter.
			Do While _bMoreToCome
				_bMoreToCome = False
				' From the second pass on, the previous page is stored and the builder and height
				' counter are reset.
				If _iPageNumber > 0 Then
					ReDim Preserve _sPages(_sPages.Length)
					_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
					_stbCurrentPage = New StringBuilder
					_iCurrPageHeight = 0
				End If
				_iPageNumber += 1
				'~~ Establish Header & footers and available height.
				_stbCurrentPage.Append(sSectionHeader)
				' GetLines reads _iCurrPageHeight as the Y position of its first line, so the
				' header height must be added first.
				_iCurrPageHeight += iCurrPageHeight
				iSectionTotalHeight = 0
                _stbCurrentPage.Append(GetLines(CInt(_decPageHeight - _iCurrPageHeight - iFooterHeight), iSectionTotalHeight, typConnection))
                _iCurrPageHeight += iSectionTotalHeight
                iSectionTotalHeight = 0
				_stbCurrentPage.Append(GetFooter(iFooterHeight, typConnection, False))
			Loop
			' The loop never stores the last page, so it is added here.
			ReDim Preserve _sPages(_sPages.Length)
			_sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

			Dim iPos As Integer
			' Page numbers are only known once all pages exist; with three pages, the second page
			' shows 2 / 3. This runs before copies are made, so each copy set is numbered from 1
			' again.
			For iPos = 0 To _sPages.Length - 1
				_stbCurrentPage = New StringBuilder(_sPages(iPos))
				_stbCurrentPage.Replace("%PageNo%", CStr(iPos + 1) & " / " & CStr(_sPages.Length))
				_sPages(iPos) = _stbCurrentPage.ToString
				clsPrinting.GetPrintingImages(_sPages(iPos), _hstImages, typConnection)
			Next iPos

			' Copies are made only for transfers, using the flag captured before the loop.
			If bMultipleCopies Then
				MakeMultipleCopies(typConnection)
			End If

            '~~ Display pages through Print Preview Windows Form
            Dim objPreview As New Print_Preview.PrintPreview(False)
            ' The preview object is created even when printing straight to a printer. Super users
            ' get editing mode.
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                objPreview.EditingMode = True
            End If

            If typConnection.chlHandler.SuppressMessages Then
                Print_Preview.PrintPreview.SuppressErrors = True
            End If

            ' The preview window opens only when no printer settings are given. With settings, the
            ' pages go straight to that printer; with bPreview False and no settings, nothing is
            ' shown.
            If bPreview And (pstPrinterSettings Is Nothing) Then
                objPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            ElseIf pstPrinterSettings IsNot Nothing Then
                objPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstPrinterSettings, _hstImages)
            End If

            ' The preview reports errors through a shared property. The error is passed to the
            ' handler and then cleared, so a later print does not report it again.
            If Not Print_Preview.PrintPreview.ErrorException Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
                Print_Preview.PrintPreview.ErrorException = Nothing
            End If

        Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return _sPages
	End Function
    ''' <summary>
    ''' Turns the page set into one titled set per row of the transfer-copies parameter, filling
    ''' each set's %CopyType% token with that row's Description. The copies are made from pages that
    ''' already carry their page numbers.
    ''' </summary>
    Private Sub MakeMultipleCopies(ByVal typConnection As IConnectionVars)
        Dim iLineCount As Integer
        Try
			'~~ As we need to print multiple copies, it is easier to just recreate the entire thing than broaden
			Dim iCopyCount, iPgRoot As Integer
			iLineCount = 0
			Dim sCopyTitle As String = ""
			Dim sAdditionalCopies()() As String = {}

            '~~ Print multiple copies where definitions of copies exist
            Dim dtsCopyTypes As DataSet = typConnection.prmParameters.GetParamDataset("STOCK_MOVEMENT_TRANSFER_COPIES", True, True)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCopyTypes)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Sub
            End Select
            Dim iRows As Integer = dtsCopyTypes.Tables(0).Rows.Count
            ' With no copy rows the count is treated as one. No clones are made, and because the
            ' title loop does not run, no title is filled in.
            If iRows = 0 Then
                iRows = 1
            End If
            ' N rows need N-1 clones of the pages; the original pages serve as the remaining set.
            If iRows > 1 Then
                ReDim sAdditionalCopies(iRows - 2)
                For iPgRoot = 0 To iRows - 2
                    sAdditionalCopies(iPgRoot) = New String(_sPages.Length - 1) {}
                    Array.Copy(_sPages, 0, sAdditionalCopies(iPgRoot), 0, _sPages.Length)
                Next
            End If

            '~~ Loop through each parameter value - should be Description which represents the copy type:
            '~~ i.e. Delivery, Office, Warehouse etc.  This is a tokenised value
            Dim iRecNo As Integer
            ' iLineCount numbers the rows from 1 to N. Rows 1 to N-1 write into clone
            ' iLineCount-1, and the last row writes into the original pages. Example with rows A,
            ' B, C: A goes to clone 0, B to clone 1 and C to the original pages.
            For iRecNo = 0 To dtsCopyTypes.Tables(0).Rows.Count - 1
                '~~ Load the token value
                iLineCount += 1
                sCopyTitle = dtsCopyTypes.Tables(0).Rows(iRecNo)("Description").ToString

                '~~ Loop through each PAGE in the print job and insert the copy title
                For iPgRoot = 0 To _sPages.Length - 1
                    If iLineCount = iRows Then
                        '~~ This is the first set of pages, changes are made to _sPages() array
                        _stbCurrentPage = New StringBuilder(_sPages(iPgRoot))
                        _stbCurrentPage.Replace("%CopyType%", sCopyTitle)
                        _sPages(iPgRoot) = _stbCurrentPage.ToString
                    Else
                        '~~ All subsequent pages sets are are logged in sAdditionalCopies()
                        _stbCurrentPage = New StringBuilder(sAdditionalCopies(iLineCount - 1)(iPgRoot))
                        _stbCurrentPage.Replace("%CopyType%", sCopyTitle)
                        sAdditionalCopies(iLineCount - 1)(iPgRoot) = _stbCurrentPage.ToString
                    End If
                Next iPgRoot
            Next iRecNo

            '~~  If there is more than one copy to do, add the remaining pages
            If iRows > 1 Then
                Dim lPageCount, lTotalPages As Integer
                lPageCount = _sPages.Length
                ' After the loop, iLineCount equals the row count, so two pages and three rows
                ' give six slots. Clone k fills slots (k+1)*2 and (k+1)*2+1, so the job reads C,
                ' C, A, A, B, B.
                lTotalPages = lPageCount * iLineCount
                ReDim Preserve _sPages(lTotalPages - 1)
                '~~ Loop through each of the additional pages back into _sPages()
                For iCopyCount = 0 To sAdditionalCopies.Length - 1
                    For iPgRoot = 0 To lPageCount - 1
                        _sPages(((iCopyCount + 1) * lPageCount) + iPgRoot) = sAdditionalCopies(iCopyCount)(iPgRoot)
                    Next iPgRoot
                Next iCopyCount
            End If

        Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Fills the header template for the current mode, returns it, and reports its section height
	''' through iSectionHeight. Pick with transfer, pick within one warehouse, and transfer without
	''' pick each have their own template and title. The document-number label depends only on the
	''' transfer flag.
	''' </summary>
	Private Function GetHeader(ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars) As String
		Dim sSectionString As String = ""
		Try
			'~~ Get our formatting variables
			Dim sbString As New StringBuilder
			Dim iSectionHeader As Integer = 0
			Dim sCompanyAddress As String = ""
			Dim sFromWHAddress As String = ""
			Dim sFromWHPhone As String = ""
			Dim sFromWHEmail As String = ""
			Dim sToWHAddress As String = ""
			Dim sToWHPhone As String = ""
			Dim sToWHEmail As String = ""

			Dim typBinLocation As New clsBinLocation
			Dim objUser As New clsUser
			Dim sUserName As String = ""

            '~~ Get the appropriate header.
            If _bPick Then
                If _bTransfer Then
                    sbString.Append(GetReportXML("DocumentHeader-PickTransfer", iSectionHeight, typConnection, iSectionHeader))
                Else
                    sbString.Append(GetReportXML("DocumentHeader-PickMovement", iSectionHeight, typConnection, iSectionHeader))
                End If
            Else
                sbString.Append(GetReportXML("DocumentHeader-Transfer", iSectionHeight, typConnection, iSectionHeader))
            End If
            ' A nonzero page height stored with the header format replaces the current one. For
            ' example, a stored 210 makes every later page break use 210 instead of 297; zero
            ' keeps the current value.
            If iSectionHeader > 0 Then
				_decPageHeight = iSectionHeader
			End If
			'~~ Load and format Company Information

			'~~ Complete the build of the Company Address string.  This will be a multi-line entry, so 
			'~~ use api CRLF in the string building.
			If _bReprint Then
				sbString.Replace("%Reprint%", typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.SimpleSearch, "Reprint"))
			Else
				sbString.Replace("%Reprint%", "")
			End If

            If _bPick Then
                If _bTransfer Then
                    sbString.Replace("%DocumentTitle%", typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.SimpleSearch, "Stock Transfer Pick"))
                Else
                    sbString.Replace("%DocumentTitle%", typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.SimpleSearch, "Stock Movement"))
                End If
            Else
                sbString.Replace("%DocumentTitle%", typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.SimpleSearch, "Stock Transfer"))
            End If
            If _bTransfer Then
                sbString.Replace("%DocumentNo%", typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.SimpleSearch, "Transfer No"))
            Else
                sbString.Replace("%DocumentNo%", typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.SimpleSearch, "Movement No"))
            End If

            ' With the Addresses module installed, the state's description is printed; otherwise
            ' its code is. Each address puts the street on one line and the suburb, state and
            ' postcode on the next.
            If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.Addresses, typConnection, False) Then
				With _typCompanyInfo.PostalAddress
					sCompanyAddress = .Address & vbCrLf & .Suburb & " " & ._StateDescription & " " & .Postcode
				End With
				With _typFromWarehouse.Address
					sFromWHAddress = .Address & vbCrLf & .Suburb & " " & ._StateDescription & " " & .Postcode
				End With
				With _typToWarehouse.Address
					sToWHAddress = .Address & vbCrLf & .Suburb & " " & ._StateDescription & " " & .Postcode
				End With
			Else
				With _typCompanyInfo.PostalAddress
					sCompanyAddress = .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode
				End With
				With _typFromWarehouse.Address
					sFromWHAddress = .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode
				End With
				With _typToWarehouse.Address
					sToWHAddress = .Address & vbCrLf & .Suburb & " " & ._StateCode & " " & .Postcode
				End With
			End If
			sFromWHPhone = clsTelephone.GetDefaultPhoneNoOrFaxNo(ReferenceType.Warehouse, _typFromWarehouse.ID, TelephoneType.Telephone, typConnection)
			sToWHPhone = clsTelephone.GetDefaultPhoneNoOrFaxNo(ReferenceType.Warehouse, _typToWarehouse.ID, TelephoneType.Telephone, typConnection)
			sFromWHEmail = clsEmail.GetDefaultEmail(ReferenceType.Warehouse, _typFromWarehouse.ID, typConnection).EmailAddress
			sToWHEmail = clsEmail.GetDefaultEmail(ReferenceType.Warehouse, _typToWarehouse.ID, typConnection).EmailAddress

            ' Values are HTML-encoded before going into the markup template, so characters such as
            ' & or < in a name do not break it.
            sbString.Replace("%CompanyABN%", HtmlEncode(_typCompanyInfo.ABN))
            sbString.Replace("%CompanyName%", HtmlEncode(_typCompanyInfo.Name))
            sbString.Replace("%CompanyDetails%", HtmlEncode(sCompanyAddress))
            sbString.Replace("%CompanyPhone%", HtmlEncode(_typCompanyInfo.TelephoneNo))
            sbString.Replace("%CompanyFax%", HtmlEncode(_typCompanyInfo.FaxNo))
            sbString.Replace("%WebAddress%", HtmlEncode(_typCompanyInfo.WebAddress))
            sbString.Replace("%EmailAddress%", HtmlEncode(_typCompanyInfo.EmailAddress))
            sbString.Replace("%FromWHCode%", HtmlEncode(_typFromWarehouse.Code))
            sbString.Replace("%FromWHDesc%", HtmlEncode(_typFromWarehouse.Description))
            sbString.Replace("%FromWHAddress%", HtmlEncode(sFromWHAddress))
            sbString.Replace("%FromWHTelephone%", HtmlEncode(sFromWHPhone))
            sbString.Replace("%FromWHEmail%", HtmlEncode(sFromWHEmail))
            sbString.Replace("%FromWHContact%", HtmlEncode(_typFromWarehouse.ContactPerson))
            sbString.Replace("%ToWHCode%", HtmlEncode(_typToWarehouse.Code))
            sbString.Replace("%ToWHDesc%", HtmlEncode(_typToWarehouse.Description))
            sbString.Replace("%ToWHAddress%", HtmlEncode(sToWHAddress))
            sbString.Replace("%ToWHTelephone%", HtmlEncode(sToWHPhone))
            sbString.Replace("%ToWHEmail%", HtmlEncode(sToWHEmail))
            sbString.Replace("%ToWHContact%", HtmlEncode(_typToWarehouse.ContactPerson))
            sbString.Replace("%MovementNo%", HtmlEncode(_typStockMovement.StockMovementNo))
            sbString.Replace("%Reference%", HtmlEncode(_typStockMovement.Reference))
            ' The movement date uses the configured short date format, but the print date is
            ' always today's date in fixed day/month/year form.
            sbString.Replace("%MovementDate%", HtmlEncode(typConnection.mlpProcessor.FormatDate(_typStockMovement.StockMovementDate, "DATE_Short")))
            sbString.Replace("%PrintDate%", HtmlEncode(Format(Date.Today(), "dd/MM/yyyy")))

            ' The name shown is that of the user recorded on the movement, not that of whoever is
            ' printing.
            objUser.GetDetails(_typStockMovement.UserID, "", sUserName, _typStockMovement.UserID, "", eSearchField.CodeOrDescriptionOrUsername, typConnection.chlHandler)
            sbString.Replace("%UserName%", HtmlEncode(sUserName))
            sSectionString = sbString.ToString
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSectionString
	End Function
	''' <summary>
	''' Returns the footer template for the current mode with the print date and user filled in, and
	''' reports its height through iSectionHeight. When the current line was split, the continued
	''' text is appended after the template.
	''' </summary>
	Private Function GetFooter(ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars, Optional ByVal bIsPackingSlip As Boolean = False) As String
		Dim sSectionString As String = ""
		Try
			'~~  We have completed the page build, and may know have a CONTINUED flag
			Dim sbString As New StringBuilder
			Dim sContinued As String = ""
			Dim objUser As New clsUser
			Dim sUserName As String = ""
			Dim iSectionFooter As Integer

            If _bPick Then
                If _bTransfer Then
                    iSectionFooter = 0
                    sbString.Append(GetReportXML("DocumentFooter-PickTransfer", iSectionHeight, typConnection, iSectionFooter))
                Else
                    iSectionFooter = 0
                    sbString.Append(GetReportXML("DocumentFooter-PickMovement", iSectionHeight, typConnection, iSectionFooter))
                End If
            Else
                iSectionFooter = 0
                sbString.Append(GetReportXML("DocumentFooter-Transfer", iSectionHeight, typConnection, iSectionFooter))
            End If

            ' GetBatchBinLines sets this flag when a line's batch rows overflow, and GetLines
            ' clears it after a line completes. By the time the footer is built, it tells whether
            ' this page ended partway through a line.
            If _bLineContinued Then
                sContinued = HtmlEncode(_sContinued)
            End If
            sbString.Append(sContinued)

			sbString.Replace("%PrintDate%", HtmlEncode(Format(Date.Today(), "dd/MM/yyyy")))
			objUser.GetDetails(_typStockMovement.UserID, "", sUserName, _typStockMovement.UserID, "", eSearchField.CodeOrDescriptionOrUsername, typConnection.chlHandler)
			sbString.Replace("%UserName%", HtmlEncode(sUserName))
			sSectionString = sbString.ToString
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSectionString
	End Function

	''' <summary>
	''' Appends as many line templates as fit in iAvailable, starting at row _iLineCounter, and adds
	''' the height used to iSectionHeight. In the default layout each movement line is followed by
	''' its batch/bin rows. In the product-batch layout each joined bin row is a line of its own
	''' with its batch fields filled in.
	''' </summary>
	Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars) As String
		Dim sSectionString As String = ""
		Dim dRows() As DataRow
		Dim iLineHeight As Integer
		Try
			Dim iRowsPrinted As Integer = 0
			Dim sbString As New StringBuilder
			Dim sLine As String = ""
			Dim iSectionLine As Integer

			'~~ First, save our current height to actual vs. provisional
			Dim iCurrHeight As Integer = _iCurrPageHeight
			'~~ Now, loop through the dataset
			'~~ Get all the pick lines that we will be printing.
			If _dtvProdBinDetails.Count = 0 Then
				_bBatchBinOnProductLine = False
			End If

            If _bBatchBinOnProductLine Then
                dRows = _dtvProdBinDetails.ToTable.Select
            Else
                dRows = _dtsMovementLines.Tables(0).Select
            End If
            Dim lMovementLineID As Long
            ' The field itself is the loop counter, so progress survives from one call to the
            ' next. Only the product line's own height is checked here; its batch rows are checked
            ' one at a time inside GetBatchBinLines.
            For _iLineCounter = _iLineCounter To dRows.Count - 1
				iRowsPrinted += 1
				Dim iPageHeight As Integer
                If _bPick Then
                    If _bTransfer Then
                        iPageHeight = 0
                        sLine = GetReportXML("LineDetail-PickTransfer", iLineHeight, typConnection, iPageHeight)
                    Else
                        iPageHeight = 0
                        sLine = GetReportXML("LineDetail-PickMovement", iLineHeight, typConnection, iPageHeight)
                    End If
				Else
                    iPageHeight = 0
                    sLine = GetReportXML("LineDetail-Transfer", iLineHeight, typConnection, iPageHeight)
                End If
                ' Example: with 8 units left and a line height of 10, the page stops here, and
                ' this row is printed first on the next page.
                If iAvailable < iLineHeight Then
                    _bMoreToCome = True
                    Exit For
                End If
                With dRows(_iLineCounter)
                    lMovementLineID = CLng(Val(.Item("ID").ToString))
                    ' Replace runs over the whole builder, but earlier lines already had their
                    ' tokens replaced, so only the tokens of the line just appended are affected.
                    sbString.Append(sLine)
                    clsCommonFunctions.SetXMLPosition(sbString, "%LineYPlus%", iCurrHeight, typConnection)
                    sbString.Replace("%LineY1%", CStr(iCurrHeight))
                    sbString.Replace("%ProductCode%", HtmlEncode(.Item("ProductCode").ToString))
                    sbString.Replace("%ProductDesc%", HtmlEncode(.Item("ProductDesc").ToString))
                    sbString.Replace("%ProductShortDesc%", HtmlEncode(.Item("ProductShortDesc").ToString))
                    sbString.Replace("%TfrQty%", HtmlEncode(typConnection.mlpProcessor.FormatNumber(Val(.Item("TransferQty").ToString), "STOCKMOVEMENT_QTY")))
                    sbString.Replace("%SOHQty%", HtmlEncode(typConnection.mlpProcessor.FormatNumber(Val(.Item("SOHQuantity").ToString), "STOCKMOVEMENT_QTY")))
                    sbString.Replace("%UOMCode%", HtmlEncode(.Item("UOMCode").ToString))
                    sbString.Replace("%UOMDesc%", HtmlEncode(.Item("UOMDesc").ToString))

                    If _bBatchBinOnProductLine Then
                        sbString.Replace("%BatchTfrQty%", HtmlEncode(typConnection.mlpProcessor.FormatNumber(Val(.Item("BatchTfrQty").ToString), "STOCKMOVEMENT_QTY")))
                        sbString.Replace("%BatchSOHQty%", HtmlEncode(typConnection.mlpProcessor.FormatNumber(Val(.Item("BatchSOHQty").ToString), "STOCKMOVEMENT_QTY")))
                        sbString.Replace("%FromWH_SOHQty%", HtmlEncode(typConnection.mlpProcessor.FormatNumber(Val(.Item("FromWH_SOHQty").ToString), "STOCKMOVEMENT_QTY")))
                        sbString.Replace("%ToWH_SOHQty%", HtmlEncode(typConnection.mlpProcessor.FormatNumber(Val(.Item("ToWH_SOHQty").ToString), "STOCKMOVEMENT_QTY")))
                        sbString.Replace("%FromBinCode%", HtmlEncode(.Item("FromBinCode").ToString))
                        sbString.Replace("%FromBinDesc%", HtmlEncode(.Item("FromBinDesc").ToString))
                        ' For transfers the destination bin is left blank.
                        If _bTransfer Then
                            sbString.Replace("%ToBinCode%", HtmlEncode(""))
                            sbString.Replace("%ToBinDesc%", HtmlEncode(""))
                        Else
                            sbString.Replace("%ToBinCode%", HtmlEncode(.Item("ToBinCode").ToString))
                            sbString.Replace("%ToBinDesc%", HtmlEncode(.Item("ToBinDesc").ToString))
                        End If
                        sbString.Replace("%SerialBatch%", HtmlEncode(.Item("SerialBatch").ToString))
                        ' A null date prints as empty text instead of reaching CDate, which cannot
                        ' convert DBNull.
                        If IsDBNull(.Item("UseByDate")) Then
                            sbString.Replace("%UseByDate%", HtmlEncode(""))
                        Else
                            sbString.Replace("%UseByDate%", HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(.Item("UseByDate")), "DATE_Short")))
                        End If
                        If IsDBNull(.Item("MfgDate")) Then
                            sbString.Replace("%MfgDate%", HtmlEncode(""))
                        Else
                            sbString.Replace("%MfgDate%", HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(.Item("MfgDate")), "DATE_Short")))
                        End If
                        sbString.Replace("%GradeCode%", HtmlEncode(.Item("GradeCode").ToString))
                        sbString.Replace("%GradeDesc%", HtmlEncode(.Item("GradeDesc").ToString))
                    Else
                        ' In the default layout the batch tokens in the line template are blanked,
                        ' because the batch details follow as separate rows.
                        sbString.Replace("%BatchTfrQty%", HtmlEncode(""))
                        sbString.Replace("%BatchSOHQty%", HtmlEncode(""))
                        sbString.Replace("%FromBinCode%", HtmlEncode(""))
                        sbString.Replace("%FromBinDesc%", HtmlEncode(""))
                        sbString.Replace("%ToBinCode%", HtmlEncode(""))
                        sbString.Replace("%ToBinDesc%", HtmlEncode(""))
                        sbString.Replace("%SerialBatch%", HtmlEncode(""))
                        sbString.Replace("%UseByDate%", HtmlEncode(""))
                        sbString.Replace("%MfgDate%", HtmlEncode(""))
                        sbString.Replace("%GradeCode%", HtmlEncode(""))
                        sbString.Replace("%GradeDesc%", HtmlEncode(""))
                    End If
                End With
                ' The line's height is taken off the remaining space and moves the Y position down
                ' before its batch rows are placed.
                iSectionHeight += iLineHeight
                iCurrHeight += iLineHeight
                iAvailable -= iLineHeight

                '~~ Set up Bin Lines
                If Not _bBatchBinOnProductLine Then
                    ' Batch rows are placed directly below their line, and their height reduces
                    ' the space left for the next line.
                    iSectionLine = 0
                    sbString.Append(GetBatchBinLines(iAvailable, iCurrHeight, iSectionLine, typConnection, lMovementLineID))
                    iSectionHeight += iSectionLine
                    iCurrHeight += iSectionLine
                    iAvailable -= iSectionLine
                End If

                ' A completed line clears the continued flag. When batch rows overflowed, the
                ' counter is not advanced, so the next page reprints this line's template and then
                ' carries on with its remaining batch rows.
                If Not _bMoreToCome Then _bLineContinued = False
                If _bMoreToCome Then Exit For
            Next
			sSectionString = sbString.ToString
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSectionString
	End Function
    ''' <summary>
    ''' Prints the batch/bin rows of one movement line, starting at _iBatchLineCounter. Rows are
    ''' sorted by pick sequence, bin, use-by date, manufacture date, serial/batch and grade. iHeight
    ''' is the Y position of the first row, and iSectionHeight returns the height used.
    ''' </summary>
    Private Function GetBatchBinLines(ByVal iAvailable As Integer, ByVal iHeight As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars, ByVal lMovementLineID As Long) As String
        Dim sSectionString As String = ""
        Dim iSectionLine As Integer
        Dim lFromBin As Long
        Try
            '~~ Get our formatting variables
            Dim sbString As New StringBuilder
            Dim sLine As String = ""
            Dim iPageHeight As Integer

            '~~ Next, get pick lines that need to be printed.
            If _bPick Then
                If _bTransfer Then
                    iPageHeight = 0
                    sLine = GetReportXML("BatchBinDetail-PickTransfer", iSectionLine, typConnection, iPageHeight)
                Else
                    iPageHeight = 0
                    sLine = GetReportXML("BatchBinDetail-PickMovement", iSectionLine, typConnection, iPageHeight)
                End If
            Else
                iPageHeight = 0
                sLine = GetReportXML("BatchBinDetail-Transfer", iSectionLine, typConnection, iPageHeight)
            End If
            '~~ Filter movement lines for current movement line
            _dtvBinDetails.RowFilter = " ID = " & lMovementLineID
            _dtvBinDetails.Sort = " PickSequenceNo, FromBinCode, UseByDate, MfgDate, SerialBatch, GradeCode"
            For _iBatchLineCounter = _iBatchLineCounter To _dtvBinDetails.Count - 1
                Dim drvBuild As DataRowView = _dtvBinDetails.Item(_iBatchLineCounter)
                ' Example: with 90 units left after the product line and 5 per batch row, 18 rows
                ' fit. The 19th finds 0 left, sets both flags, and leaves the counter at 18 for
                ' the next page.
                If iAvailable < iSectionLine Then
                    _bMoreToCome = True
                    _bLineContinued = True
                    Exit For
                End If
                sbString.Append(sLine)
                sbString.Replace("%LineY1%", CStr(iHeight))
                ' Y2 is the row's last unit: a start of 120 with height 5 gives 120 and 124.
                sbString.Replace("%LineY2%", CStr(iHeight + iSectionLine - 1))
                sbString.Replace("%BatchTfrQty%", HtmlEncode(typConnection.mlpProcessor.FormatNumber(Val(drvBuild.Item("BatchTfrQty").ToString), "STOCKMOVEMENT_QTY")))
                sbString.Replace("%BatchSOHQty%", HtmlEncode(typConnection.mlpProcessor.FormatNumber(Val(drvBuild.Item("BatchSOHQty").ToString), "STOCKMOVEMENT_QTY")))
                ' The source bin is shown only when it differs from the previous row's bin.
                ' lFromBin starts at 0 on each call, so the first row on a page always shows it.
                If lFromBin <> Val(drvBuild.Item("FromBinLocationID").ToString) Then
                    sbString.Replace("%FromBinCode%", HtmlEncode(drvBuild.Item("FromBinCode").ToString))
                    sbString.Replace("%FromBinDesc%", HtmlEncode(drvBuild.Item("FromBinDesc").ToString))
                Else
                    sbString.Replace("%FromBinCode%", HtmlEncode(""))
                    sbString.Replace("%FromBinDesc%", HtmlEncode(""))
                End If
                lFromBin = CLng(Val(drvBuild.Item("FromBinLocationID").ToString))
                If _bTransfer Then
                    sbString.Replace("%ToBinCode%", HtmlEncode(""))
                    sbString.Replace("%ToBinDesc%", HtmlEncode(""))
                Else
                    sbString.Replace("%ToBinCode%", HtmlEncode(drvBuild.Item("ToBinCode").ToString))
                    sbString.Replace("%ToBinDesc%", HtmlEncode(drvBuild.Item("ToBinDesc").ToString))
                End If
                sbString.Replace("%SerialBatch%", HtmlEncode(drvBuild.Item("SerialBatch").ToString))
                If IsDBNull(drvBuild.Item("UseByDate")) Then
                    sbString.Replace("%UseByDate%", "")
                Else
                    sbString.Replace("%UseByDate%", HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(drvBuild.Item("UseByDate")), "DATE_Short")))
                End If
                If IsDBNull(drvBuild.Item("MfgDate")) Then
                    sbString.Replace("%MfgDate%", "")
                Else
                    sbString.Replace("%MfgDate%", HtmlEncode(typConnection.mlpProcessor.FormatDate(CDate(drvBuild.Item("MfgDate")), "DATE_Short")))
                End If
                sbString.Replace("%GradeCode%", HtmlEncode(drvBuild.Item("GradeCode").ToString))
                sbString.Replace("%GradeDesc%", HtmlEncode(drvBuild.Item("GradeDesc").ToString))

                iSectionHeight += iSectionLine
                iHeight += iSectionLine
                iAvailable -= iSectionLine
                If _bMoreToCome Then
                    Exit For
                End If
            Next
            ' Once every batch row of the line is printed, the counter resets so the next line
            ' starts at its first row; after an overflow, it keeps its place.
            If Not _bMoreToCome Then
                _iBatchLineCounter = 0
            End If

            sSectionString = sbString.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSectionString
    End Function
    ''' <summary>
    ''' Looks up a template by code. TextField4 holds the markup, NumField1 the section height and
    ''' NumField2 the page height. An unknown code returns an empty string and leaves both ByRef
    ''' heights unchanged, which is why callers set iPageHeight to zero before calling.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars, Optional ByRef iPageHeight As Integer = 0) As String
		Dim sReportXML As String = ""
		Try
			'~~ When using Text based field formats, all the line and size definitions are stored in the parameter attributes
			'~~ iSectionHeight is the dimension of the XML text (NumField1), iPageHeight is the height of the page (NumField2)
			'~~ iPageHeight is returned as a by-reference variable (as it is not always necessary, we are saying in the function
			'~~ defintion that it is optional.
			Dim typFormat As cls_Param = CType(_hstPrintFormats.Item(sReportName), cls_Param)
			If Not typFormat Is Nothing Then
				With typFormat
					sReportXML = .TextField4
					iSectionHeight = CInt(.NumField1)
					iPageHeight = CInt(.NumField2)
				End With
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sReportXML
	End Function

#Region " IDisposable Support "
	' To detect redundant calls
	Private disposedValue As Boolean

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		' Only records that disposal happened; the datasets and views are released in Dispose().
		If Not Me.disposedValue Then
            If disposing Then
            End If
		End If
		Me.disposedValue = True
	End Sub
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
		' Releases the movement-line dataset and both bin views. Each is checked for Nothing
		' because the constructor catches exceptions and may not have created them.
		If Not _dtsMovementLines Is Nothing Then
			_dtsMovementLines.Dispose()
		End If
        If Not _dtvBinDetails Is Nothing Then
            _dtvBinDetails.Dispose()
        End If
        If Not _dtvProdBinDetails Is Nothing Then
            _dtvProdBinDetails.Dispose()
        End If
    End Sub
#End Region

End Class
