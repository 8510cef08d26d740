' Builds paginated debtor statements as XML page markup from configurable section templates, then
' hands the pages to Print_Preview for on-screen preview, a PDF file or a PDF memory stream. The
' shared entry points load the period, company and debtor and construct an instance, which loads
' child debtors, the cached templates and the transaction SQL; they then call PrintDocument or its
' invoice-only twin. Those loop page by page: header, as many transaction lines as fit, then a
' page or document footer. The line routines keep their position in instance fields, so each call
' resumes where the previous page stopped. Templates, transaction SQL, page height, images, the
' invoice-only flag and the output stream are Shared, so they carry over between instances.
' PrintBatchDebtorAccounts repeats this per debtor and raises events to hand off page batches and
' report progress.
Option Explicit On
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports Print_Preview

Public Class clsDebtorAccountPrint
    Implements IDisposable


    ''' <summary>
    ''' Markup of the page being built. PrintDocument appends header, lines and footer into it, then
    ''' moves the text into _sPages and starts a fresh builder for the next page.
    ''' </summary>
    Private _stbCurrentPage As New System.Text.StringBuilder
    ''' <summary>
    ''' Finished pages in order. The array grows one slot per page and is walked once more at the
    ''' end to fill %PageNo% and %NumPages%, because the page count is only known after the last
    ''' page.
    ''' </summary>
    Private _sPages() As String
    ''' <summary>
    ''' Pages started so far. Zero means the first page is still being built, so the page loop has
    ''' nothing to flush before it.
    ''' </summary>
    Private _iPageNumber As Integer
    ''' <summary>
    ''' Index of the next row of _dtsTransactions to print. It is the loop variable of the line
    ''' loops, so when a page fills and the loop exits it still points at the first unprinted row,
    ''' and the next page resumes there. It is reset to 0 only before a child debtor's rows are
    ''' queried.
    ''' </summary>
    Private _iLineCounter As Integer
    ''' <summary>
    ''' Index into _typDebtorChildren of the child being printed. As the For loop variable, an early
    ''' exit on a full page leaves it on the same child for the next page, and a normal finish
    ''' leaves it at the child count so later calls skip the loop.
    ''' </summary>
    Private _iDebtorCounter As Integer

    ''' <summary>
    ''' Set by the line routines when rows remain that did not fit. The page loop runs again while
    ''' it is True, and the footer routines read it to choose a page footer over the document
    ''' footer.
    ''' </summary>
    Private _bMoreToCome As Boolean

    ''' <summary>
    ''' Height already used on the current page. It starts at the header height and is the Y
    ''' position at which the page's first line is drawn.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    ''' <summary>
    ''' Page height in the same units as the section heights. It is Shared, starts at 210, and is
    ''' overwritten whenever a DocumentHeader template carries a page height above zero, so the last
    ''' value seen also applies to later instances.
    ''' </summary>
    Private Shared _decPageHeight As Decimal = 210


    Private _typDebtorAccount As cls_Debtor
    ''' <summary>
    ''' Child accounts of a parent debtor, with only ID, DebtorNo and DebtorName filled. The array
    ''' is empty when children are excluded or the account is not a parent.
    ''' </summary>
    Private _typDebtorChildren() As cls_Debtor
    Private _typCompanyInfo As cls_CompanyInfo
    Private _typPeriod As cls_FMS_GL_Calendar

    ''' <summary>
    ''' Transaction rows for the debtor being printed, either the parent or one child. Each new
    ''' query replaces it, and it is kept across pages while that debtor's lines continue.
    ''' </summary>
    Private _dtsTransactions As DataSet
    ''' <summary>
    ''' View over _dtsTransactions. GetLine and its helpers reset its RowFilter to the rows of one
    ''' document before each lookup.
    ''' </summary>
    Private _dtvTransactions As DataView

    ''' <summary>
    ''' True when a debtor's lines were cut off at the end of a page. The next call then skips the
    ''' query and, for the parent, the heading, and goes on from _iLineCounter.
    ''' </summary>
    Private _bLinesContinued As Boolean
    ''' <summary>
    ''' True once the parent's own rows are done, or once its query returned none, so later pages go
    ''' straight to the children.
    ''' </summary>
    Private _bHasPrintedParent As Boolean

    ''' <summary>
    ''' Whether child accounts print after the parent. The flag is also passed to the ageing query
    ''' and the statemented-flag update.
    ''' </summary>
    Private _bIncludeChildren As Boolean
    ''' <summary>
    ''' Company name and postal address built by the header routine and reused by the footer for
    ''' %CompanyInfo%, so the header must be built before the final footer.
    ''' </summary>
    Private _sCompanyInfo As String

    ''' <summary>
    ''' Polled by PrintBatchDebtorAccounts after each debtor and set through AbortProcess.
    ''' </summary>
    Private _bAbortProcessing As Boolean
    ''' <summary>
    ''' When True, the parent's transaction query adds OS_Balance &lt;&gt; 0. InitialiseFormats sets
    ''' it for the invoice-only layout.
    ''' </summary>
    Private _bHideZeroBalances As Boolean

    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
    ''' <summary>
    ''' Reader for the DEBTOR default values. InitialiseFormats creates it on first use, and GetLine
    ''' queries it again for every line.
    ''' </summary>
    Private _typDefaultValueVar As clsDefaultValueVar


    ''' <summary>
    ''' Debtor reloaded by GetAlternatePrintFormat so its custom group can be read.
    ''' </summary>
    Private _typDebtor As New cls_Debtor
    ''' <summary>
    ''' Shared flag, set from the STATEMENT_INVOICEONLY default each time an instance runs
    ''' InitialiseFormats. The static entry points read it only after constructing an instance, so
    ''' the value matches the current setting when they pick the invoice-only or standard layout.
    ''' </summary>
    Private Shared _bInvoiceDetsOnly As Boolean
    ''' <summary>
    ''' Shared flag from USE_DEBTOR_STATEMENT_TYPE. When it is set, each debtor's
    ''' StatementOutstandingInvOnly decides the line SQL, and the SQL is reloaded for every
    ''' instance.
    ''' </summary>
    Private Shared _bDebtorStatementTypesUsed As Boolean

    ''' <summary>
    ''' Shared image table. clsPrinting.GetPrintingImages fills it from the first page's markup, and
    ''' it goes with the pages to Print_Preview and to the batch event.
    ''' </summary>
    Private Shared _hstImages As Hashtable
    Public ReadOnly Property Images() As Hashtable
        Get
            Return _hstImages
        End Get
    End Property

    ''' <summary>
    ''' Raised by PrintBatchDebtorAccounts after each debtor with the number done and the total. It
    ''' fires before the abort flag is checked, so a handler can call AbortProcess and stop the run
    ''' after the current debtor.
    ''' </summary>
    Public Event StatementProcesed(ByVal sender As Object, ByVal e As StatementProcessArg)
    ''' <summary>
    ''' Raised with a batch of page markup ready for printing. It fires whenever the accumulated
    ''' page count reaches the configured maximum, and once more for any remainder.
    ''' </summary>
    Public Event FinishedGenerate(ByVal sender As Object, ByVal e As StatementPrintProcessedArg)

    Private _hstStandardFormats As Hashtable
    Private _hstAlternativeFormats As Hashtable

    Private _dteAltLastUpdated As Date
    Private _lAltCurrentLanguageID As Long

    ''' <summary>
    ''' FIELD_NAMES parameter for the alternate print field, loaded once per instance and then
    ''' reused.
    ''' </summary>
    Private _typPrintField As cls_Param
    ''' <summary>
    ''' Alternate-format link parameter, matched on NumField1 to the debtor's field value. It is
    ''' fetched again only when that value differs from _lAltFieldID.
    ''' </summary>
    Private _typAltFormatLink As cls_Param
    ''' <summary>
    ''' Alternate format parameter whose TextField1 is the format name. It is fetched again only
    ''' when the link's NumField2 differs from _lAltFormatID.
    ''' </summary>
    Private _typAltFormat As cls_Param
    Private _lAltFieldID As Long
    Private _lAltFormatID As Long
    ''' <summary>
    ''' Name of the parameter group whose rows are the section templates. It stays empty until
    ''' GetAlternatePrintFormat or LoadFormats sets it.
    ''' </summary>
    Private _sFormatName As String
    ''' <summary>
    ''' Shared cache of section templates keyed by parameter Code, such as DocumentHeader,
    ''' LineDetail or PageFooter. LoadFormats fills it and GetReportXML reads it.
    ''' </summary>
    Private Shared _hstFormats As Hashtable
    ''' <summary>
    ''' Newest LastUpdated among the cached template rows. IsUpdatedSince compares against it to
    ''' decide whether the cache must be reloaded.
    ''' </summary>
    Private Shared _dteLastUpdated As Date
    ''' <summary>
    ''' Language current when the cache was loaded. A different current language makes
    ''' InitialiseFormats reload the cache.
    ''' </summary>
    Private Shared _lLastLanguageID As Long
    ''' <summary>
    ''' Shared PDF produced by the last stream-mode print. The stream entry points return it.
    ''' </summary>
    Private Shared _msStream As IO.MemoryStream

    ''' <summary>
    ''' Preview entry point. It loads the period, company and debtor and builds an instance, which
    ''' sets the shared invoice-only flag, and only then tests that flag. Any failure goes to the
    ''' connection's error handler and nothing is shown.
    ''' </summary>
    Public Shared Sub PrintDebtorAccount(ByVal lDebtorID As Long, ByVal lPeriodID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bIncludeChildren As Boolean = True)
        Try
            Dim typPeriod As cls_FMS_GL_Calendar = clsGL_Calendar.GetFMS_GL_Calendar(lPeriodID, typConnection)
            Dim typCompanyInfo As cls_CompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            Dim typDebtorAccount As cls_Debtor = clsDebtor.GetDebtor(lDebtorID, typConnection, False, False)
            Dim clsDebtorAccount As New clsDebtorAccountPrint(typDebtorAccount, typCompanyInfo, bIncludeChildren, typConnection)
            If _bInvoiceDetsOnly = True Then
                clsDebtorAccount.PrintDocument_InvoiceOnly(True, typPeriod)
            Else
                clsDebtorAccount.PrintDocument(True, typPeriod)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the statement as a PDF memory stream. Both paths rely on the shared _msStream that
    ''' the print routines fill when they have no preview and no file path. If anything here throws,
    ''' an empty stream is returned instead.
    ''' </summary>
    Public Shared Function GetDebtorAccountPDFStream(ByVal lDebtorID As Long, ByVal lPeriodID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bIncludeChildren As Boolean = True) As IO.MemoryStream
        Try
            Dim typPeriod As cls_FMS_GL_Calendar = clsGL_Calendar.GetFMS_GL_Calendar(lPeriodID, typConnection)
            Dim clsDebtorAccount As clsDebtorAccountPrint = SetupclsPrint(lDebtorID, lPeriodID, typConnection, bIncludeChildren)

            If _bInvoiceDetsOnly = True Then
                clsDebtorAccount.PrintDocument_InvoiceOnly(False, typPeriod) ' print to Stream does not work
                Return _msStream
            Else
                Return clsDebtorAccount.PrintDocument_Stream(False, typPeriod)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return New IO.MemoryStream
        End Try
    End Function

    ''' <summary>
    ''' Writes a PDF to sPdfOutputFolder + sFilename. The two are joined by plain concatenation, so
    ''' the folder must carry its trailing separator. Print_Preview errors are reported through the
    ''' error handler but do not change the Boolean result.
    ''' </summary>
    Public Shared Function PrintDebtorAccountToPDF(ByVal lDebtorID As Long, ByVal lPeriodID As Long, ByVal sPdfOutputFolder As String, ByVal sFilename As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bIncludeChildren As Boolean = True) As Boolean
        PrintDebtorAccountToPDF = False
        Try
            Dim typPeriod As cls_FMS_GL_Calendar = clsGL_Calendar.GetFMS_GL_Calendar(lPeriodID, typConnection)
            Dim clsDebtorAccount As clsDebtorAccountPrint = SetupclsPrint(lDebtorID, lPeriodID, typConnection, bIncludeChildren)

            If _bInvoiceDetsOnly = True Then
                If clsDebtorAccount.PrintDocument_InvoiceOnly(False, typPeriod, sPdfOutputFolder + sFilename).Length > 0 Then
                    PrintDebtorAccountToPDF = True
                End If
            Else
                ' Success here means pages were produced for the PDF file.
                If clsDebtorAccount.PrintDocument(False, typPeriod, sPdfOutputFolder + sFilename).Length > 0 Then
                    PrintDebtorAccountToPDF = True
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Loads company info and the debtor and constructs a print instance for the stream and PDF
    ''' entry points. Returns Nothing if loading or construction throws, after reporting the error.
    ''' </summary>
    Public Shared Function SetupclsPrint(ByVal lDebtorID As Long, ByVal lPeriodID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bIncludeChildren As Boolean = True) As clsDebtorAccountPrint
        SetupclsPrint = Nothing
        Try
            Dim typCompanyInfo As cls_CompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            Dim typDebtorAccount As cls_Debtor = clsDebtor.GetDebtor(lDebtorID, typConnection, False, False)
            SetupclsPrint = New clsDebtorAccountPrint(typDebtorAccount, typCompanyInfo, bIncludeChildren, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Prints many debtors in one run. Each debtor gets its own instance and pages, and pages are
    ''' gathered into jobs that are handed out through FinishedGenerate rather than printed here.
    ''' StatementProcesed reports progress after each debtor, and AbortProcess can stop the run
    ''' between debtors.
    ''' </summary>
    Public Sub PrintBatchDebtorAccounts(ByVal lDebtorAccountIDs() As Long, ByVal lPeriodID As Long, ByVal bIncludeChildren As Boolean, ByVal pstPrinter As System.Drawing.Printing.PrinterSettings, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim hsImages As New Hashtable
            Dim typDebtorAccount As cls_Debtor
            Dim sPages() As String = {}
            Dim iOffset As Integer
            Dim i, j As Integer
            Dim sDebtorPages() As String
            Dim clsDebtorAccount As clsDebtorAccountPrint

            Dim typDefaultValueVar As New clsDefaultValueVar(typConnection, "PRINTING")
            ' Val turns blank or non-numeric text into 0, which the next line replaces with 10
            ' pages per job.
            Dim iMaxPagesPerPrintJob As Integer = Val(typDefaultValueVar.GetValue("MaxPagePerPrintJob", EnumReturnValue.Value))
            If iMaxPagesPerPrintJob = 0 Then iMaxPagesPerPrintJob = 10

            ' Cleared at the start so that an abort from an earlier run does not stop this one.
            _bAbortProcessing = False
            Dim typPeriod As cls_FMS_GL_Calendar = clsGL_Calendar.GetFMS_GL_Calendar(lPeriodID, typConnection)
            Dim typCompanyInfo As cls_CompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

            For i = 0 To lDebtorAccountIDs.Length - 1
                typDebtorAccount = clsDebtor.GetDebtor(lDebtorAccountIDs(i), typConnection, False, False)
                ' A fresh instance per debtor resets all paging state. Only the Shared fields
                ' carry over: templates, SQL, page height, images and the invoice-only flag.
                clsDebtorAccount = New clsDebtorAccountPrint(typDebtorAccount, typCompanyInfo, bIncludeChildren, typConnection)
                If _bInvoiceDetsOnly = True Then
                    sDebtorPages = clsDebtorAccount.PrintDocument_InvoiceOnly(False, typPeriod)
                Else
                    sDebtorPages = clsDebtorAccount.PrintDocument(False, typPeriod)
                End If
                ' Images returns the shared table, so this picks up whatever the latest debtor's
                ' first page loaded into it.
                hsImages = clsDebtorAccount.Images
                iOffset = sPages.Length
                ' Grows the batch array by this debtor's page count, and the loop copies the pages
                ' after the existing ones. A debtor that returned no pages leaves the size
                ' unchanged.
                ReDim Preserve sPages(sPages.Length + (sDebtorPages.Length - 1))
                For j = 0 To sDebtorPages.Length - 1
                    sPages(iOffset + j) = sDebtorPages(j)
                Next

                ' Checked only after a whole debtor is appended, so a job can exceed the maximum
                ' but never splits one debtor's pages. With a maximum of 10, debtors of 4 and then
                ' 7 pages give a single job of 11 pages.
                If sPages.Length >= iMaxPagesPerPrintJob Then
                    RaiseEvent FinishedGenerate(Me, New StatementPrintProcessedArg(sPages, pstPrinter, hsImages))
                    ' ReDim gives sPages a new empty array. The array already placed in the event
                    ' argument is not cleared by this.
                    ReDim sPages(-1)
                End If
                RaiseEvent StatementProcesed(Me, New StatementProcessArg(i + 1, lDebtorAccountIDs.Length))
                ' Exiting here skips the final flush below, so pages gathered since the last
                ' FinishedGenerate are not raised.
                If _bAbortProcessing = True Then
                    Exit Sub
                End If

            Next

            ' Hands out any pages left after the last full job, for example the final 3 pages when
            ' the maximum was not reached again.
            If sPages.Length > 0 Then
                RaiseEvent FinishedGenerate(Me, New StatementPrintProcessedArg(sPages, pstPrinter, hsImages))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Only sets the flag. The batch loop notices it after the debtor in progress, for example when
    ''' a StatementProcesed handler calls this method.
    ''' </summary>
    Public Sub AbortProcess()
        Try
            _bAbortProcessing = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Used by callers that run PrintBatchDebtorAccounts and handle its events. It stores only the
    ''' connection, because the batch builds its own per-debtor instances.
    ''' </summary>
    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        _typConnection = typConnection
    End Sub

    ''' <summary>
    ''' Stores the debtor, company and connection, loads the child accounts when the debtor is a
    ''' parent and children are wanted, then loads templates and transaction SQL through
    ''' InitialiseFormats. Errors go to the connection's error handler.
    ''' </summary>
    Private Sub New(ByVal typDebtorAccount As cls_Debtor, ByVal typCompanyInfo As cls_CompanyInfo, ByVal bIncludeChildren As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            _typDebtorAccount = typDebtorAccount
            _typCompanyInfo = typCompanyInfo
            _bIncludeChildren = bIncludeChildren
            _typConnection = typConnection

            ' Starts empty so that the child loops see zero children when children are excluded or
            ' the account is not a parent.
            ReDim _typDebtorChildren(-1)
            If _typDebtorAccount.IsParent And bIncludeChildren Then
                Dim sSQL As String = ""
                Dim dtsChildren As DataSet
                Dim iLoop As Integer
                sSQL = "SELECT * FROM ( "
                sSQL &= " SELECT "
                sSQL &= " Debtor.ID "
                ' Debtor number and name come through GetSQL_MLField over Debtor and Debtor_ML.
                ' The join below limits Debtor_ML to the current language.
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorNo", "Debtor", "Debtor_ML", "DebtorNo")
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorName", "Debtor", "Debtor_ML", "DebtorName")
                sSQL &= " FROM Debtor "
                sSQL &= " LEFT JOIN Debtor_ML ON (Debtor_ML.DebtorID = Debtor.ID AND Debtor_ML.LanguageID = "
                sSQL &= _typConnection.chlHandler.Language.CurrentLanguageID & " ) "
                sSQL &= " WHERE Debtor.ParentID = " & _typDebtorAccount.ID
                sSQL &= " ) AS Debtors "
                ' The inner select is wrapped as a derived table so that this ORDER BY can use the
                ' DebtorName alias. Children therefore print in name order.
                sSQL &= " ORDER BY DebtorName "

                dtsChildren = _typConnection.dbcConnector.GetDataSet(sSQL)
                ' On a query error the constructor returns here, leaving the empty child array and
                ' not running InitialiseFormats.
                If _typConnection.dbcConnector.DatasetIsEmpty(dtsChildren) = TrueFalseErrorType.ErrorOccurred Then
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Sub
                End If

                ' Sized from the row count, so an empty result gives an empty array.
                ReDim _typDebtorChildren(dtsChildren.Tables(0).Rows.Count - 1)
                For iLoop = 0 To dtsChildren.Tables(0).Rows.Count - 1
                    _typDebtorChildren(iLoop) = New cls_Debtor
                    With _typDebtorChildren(iLoop)
                        .ID = dtsChildren.Tables(0).Rows(iLoop).Item("ID")
                        .DebtorNo = dtsChildren.Tables(0).Rows(iLoop).Item("DebtorNo").ToString
                        .DebtorName = dtsChildren.Tables(0).Rows(iLoop).Item("DebtorName").ToString
                    End With
                Next
            End If

            ' Runs after the debtor is stored, because InitialiseFormats reads its statement type
            ' and custom group.
            InitialiseFormats()


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the statement defaults, refreshes the shared template cache when it is missing, stale
    ''' or for another language, and picks which stored transaction SQL GetLines runs. It must run
    ''' before any print routine, since GetReportXML and GetLines depend on what it loads.
    ''' </summary>
    Private Sub InitialiseFormats()
        Try
            Dim sSQL As String = ""
            Dim dtsFormat As DataSet

            If _typDefaultValueVar Is Nothing Then
                _typDefaultValueVar = New clsDefaultValueVar(_typConnection, "DEBTOR")
            End If
            ' GetValue_DefaultValue returns the stored option, which is compared with the ID of
            ' the Yes option.
            _bInvoiceDetsOnly = _typDefaultValueVar.GetValue_DefaultValue("STATEMENT_INVOICEONLY") = clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ReturnTypes.ID)

            Dim bIsAltSQLforLines As Boolean = _typDefaultValueVar.GetValue_DefaultValue("USE_ALTERNATE_SQL") = clsYesNoVar.Yes(_typConnection)
            Dim lAltFormatID As Long = _typDefaultValueVar.GetValue_DefaultValue("ALT_STATEMENT_PRINT_FIELD")
            _bDebtorStatementTypesUsed = _typDefaultValueVar.GetValue_DefaultValue("USE_DEBTOR_STATEMENT_TYPE") = clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ReturnTypes.ID)
            ' With debtor statement types on, the USE_ALTERNATE_SQL default is overridden per
            ' debtor: only a debtor whose StatementOutstandingInvOnly is Yes gets the alternate
            ' line SQL.
            If _bDebtorStatementTypesUsed = True Then
                bIsAltSQLforLines = False
                If _typDebtorAccount.StatementOutstandingInvOnly = YesNoType.Yes Then
                    bIsAltSQLforLines = True
                End If
            End If

            ' An alternate format field always reloads, because the format can differ per debtor.
            ' Otherwise the cache is reloaded only when empty, when the language changed, or when
            ' the relevant format changed after _dteLastUpdated.
            If lAltFormatID > 0 Then
                LoadFormats(lAltFormatID)
            ElseIf _hstFormats Is Nothing Or _lLastLanguageID <> _typConnection.chlHandler.Language.CurrentLanguageID Then
                LoadFormats(lAltFormatID)
            ElseIf _bInvoiceDetsOnly = True Then
                If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "DEBTOR_ACCOUNT_PRINTINGFORMAT_INVOICEONLY", _typConnection) = True Then
                    LoadFormats(lAltFormatID)
                End If
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "DEBTOR_ACCOUNT_PRINTINGFORMAT", _typConnection) = True Then
                LoadFormats(lAltFormatID)
            End If

            Dim sOption As String = ""
            ' The SQL is Shared and loaded once. Per-debtor statement types force a reload each
            ' time, because the choice can change from one debtor to the next.
            If _sTransSQL = "" Or _bDebtorStatementTypesUsed = True Then
                ' Invoice-only uses its own SQL and also turns on hiding of zero balances for the
                ' parent query in GetLines.
                If _bInvoiceDetsOnly = True Then
                    sOption = "grdDebtorAcctTxn_InvOnly"
                    _bHideZeroBalances = True
                ElseIf bIsAltSQLforLines = True Then
                    sOption = "grdDebtorAcctTxn_Statement"
                Else
                    sOption = "grdDebtorAcctTxn"
                End If
                ' The SQL text is looked up by name in SQL_Statements, with the name quoted
                ' through Str2SQL.
                sSQL = "SELECT SQL_Statement FROM SQL_Statements where [Name] = " & _typConnection.dbcConnector.Str2SQL(sOption)
                With _typConnection.dbcConnector
                    dtsFormat = .GetDataSet(sSQL)
                    Select Case .DatasetIsEmpty(dtsFormat)
                        Case TrueFalseErrorType.ErrorOccurred
                            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)
                        Case TrueFalseErrorType.False
                            ' A NULL statement leaves the previous _sTransSQL in place, which may
                            ' still be empty.
                            If IsDBNull(dtsFormat.Tables(0).Rows(0).Item("SQL_Statement")) = False Then
                                _sTransSQL = dtsFormat.Tables(0).Rows(0).Item("SQL_Statement")
                            End If
                    End Select
                End With
            End If

            clsCommonFunctions.DebugWriteline("Statement SQL  " & vbNewLine & _sTransSQL)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Works out the template group name, loads its parameter rows and rebuilds the shared cache
    ''' keyed by Code. It also records the newest LastUpdated and the current language for later
    ''' staleness checks.
    ''' </summary>
    Private Sub LoadFormats(ByVal lAltPrintFieldID As Long)
        Try
            Dim dtsFormats As DataSet
            If lAltPrintFieldID > 0 Then
                _sFormatName = GetAlternatePrintFormat(lAltPrintFieldID)
            End If
            ' Nothing and an empty name both count as empty here, since VB compares Nothing equal
            ' to "". The default group then depends on the invoice-only flag.
            If _sFormatName = "" Then
                If _bInvoiceDetsOnly = True Then
                    _sFormatName = "DEBTOR_ACCOUNT_PRINTINGFORMAT_INVOICEONLY"
                Else
                    _sFormatName = "DEBTOR_ACCOUNT_PRINTINGFORMAT"
                End If
            End If
            dtsFormats = _typConnection.prmParameters.GetParamDataset(_sFormatName, True, False)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsFormats)
                Case TrueFalseErrorType.ErrorOccurred
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim i As Integer
                    Dim typParam As cls_Param

                    ' The table is replaced wholesale, so sections removed from the format do not
                    ' linger. On an empty result or an error the previous cache stays in place.
                    _hstFormats = New Hashtable
                    For i = 0 To dtsFormats.Tables(0).Rows.Count - 1
                        typParam = _typConnection.prmParameters.PopulateParam(dtsFormats, i)
                        _hstFormats.Item(dtsFormats.Tables(0).Rows(i).Item("Code")) = typParam
                    Next
                    ' Sorted newest first, so row 0 holds the latest LastUpdated. That value is
                    ' the reference time for IsUpdatedSince in InitialiseFormats.
                    _dteLastUpdated = New DataView(dtsFormats.Tables(0)) With {.Sort = "LastUpdated DESC"}(0).Item("LastUpdated")
                    _lLastLanguageID = _typConnection.chlHandler.Language.CurrentLanguageID
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves a format name through the chain debtor field value, then ALT_STATEMENT_FORMAT_LINK
    ''' (NumField1 is the value, NumField2 the format ID), then ALT_STATEMENT_FORMATS (TextField1 is
    ''' the name). Any missing step returns the current _sFormatName unchanged, which LoadFormats
    ''' replaces with the default group when it is empty.
    ''' </summary>
    Private Function GetAlternatePrintFormat(ByVal lAltPrintFieldID As Long) As String
        Try
            Dim lAltPrintFieldValue As Long

            If lAltPrintFieldID = 0 Then Return _sFormatName

            ' Reloaded with different load flags than the constructor's copy so that CustomGroupID
            ' is available.
            _typDebtor = clsDebtor.GetDebtor(_typDebtorAccount.ID, _typConnection, True, False)

            If _typPrintField Is Nothing Then _typPrintField = _typConnection.prmParameters.GetParamClass("FIELD_NAMES", lAltPrintFieldID)

            ' Only the CUSTGROUP field code is mapped. Any other code keeps the current format
            ' name.
            Select Case _typPrintField.Code
                Case "CUSTGROUP"
                    lAltPrintFieldValue = _typDebtor.CustomGroupID
                Case Else
                    Return _sFormatName
            End Select

            ' A debtor with no custom group (value 0) keeps the current format.
            If lAltPrintFieldValue = 0 Then Return _sFormatName

            ' The link is looked up only when the group value changes, so consecutive debtors in
            ' the same group reuse it within this instance.
            If lAltPrintFieldValue <> _lAltFieldID Then
                _lAltFieldID = lAltPrintFieldValue
                _typAltFormatLink = _typConnection.prmParameters.GetParamClass("ALT_STATEMENT_FORMAT_LINK", SearchParam_SortByTypes.NumField1, lAltPrintFieldValue)
            End If

            ' ID 0 means no link row exists for this group.
            If _typAltFormatLink.ID = 0 Then Return _sFormatName

            If _typAltFormatLink.NumField2 <> _lAltFormatID Then
                _lAltFormatID = _typAltFormatLink.NumField2
                _typAltFormat = _typConnection.prmParameters.GetParamClass("ALT_STATEMENT_FORMATS", _lAltFormatID)
            End If

            ' A missing format row or a blank name falls back to the current format.
            If _typAltFormat.ID = 0 Or _typAltFormat.TextField1 = "" Then Return _sFormatName

            If _sFormatName <> _typAltFormat.TextField1 Then
                _sFormatName = _typAltFormat.TextField1
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return _sFormatName
    End Function

    ''' <summary>
    ''' Builds every page of a standard statement, then previews, writes a PDF file, or writes a PDF
    ''' into the shared _msStream depending on bPreview and sPDFPath. It then marks the period's
    ''' transactions as statemented. It returns the page markup, or an empty array after an error.
    ''' </summary>
    Private Function PrintDocument(ByVal bPreview As Boolean, ByVal typPeriod As cls_FMS_GL_Calendar, Optional ByVal sPDFPath As String = "") As String()
        Try
            Dim sHeader As String = ""
            Dim iLinesHeight As Integer
            Dim iFooterHeight As Integer
            Dim iHeaderHeight As Integer
            Dim i As Integer

            ' The period is stored before GetHeader, because the header fills the period name and
            ' end date from it.
            _typPeriod = typPeriod
            ReDim _sPages(-1)
            ' The header is built once and reused on every page. GetHeader also updates the shared
            ' page height and _sCompanyInfo.
            sHeader = GetHeader(iHeaderHeight)
            ' Called only to measure the footer: with bDoNoGetAgeings True no ageing query runs
            ' and the markup is discarded. _bMoreToCome is still False on a new instance, so the
            ' DocumentFooter height is taken.
            GetFooter(iFooterHeight, True)
            _bMoreToCome = True
            Do While _bMoreToCome = True
                ' Cleared before each page. The line routines set it again if rows remain.
                _bMoreToCome = False
                ' From the second pass on, the finished page is moved into _sPages and the height
                ' counter restarts before the header is added again.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New System.Text.StringBuilder
                    _iCurrPageHeight = 0
                End If
                _iPageNumber += 1
                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iHeaderHeight
                iLinesHeight = 0
                ' Lines get the page height left after the header and footer. With page 210,
                ' header 60 and footer 40, lines have 110 units, starting at Y 60.
                _stbCurrentPage.Append(GetLines(_decPageHeight - _iCurrPageHeight - iFooterHeight, iLinesHeight))
                _iCurrPageHeight += iLinesHeight
                iLinesHeight = 0

                ' Built after the lines, so _bMoreToCome is already final: PageFooter when more
                ' pages follow, DocumentFooter with ageings on the last page. The height it
                ' returns ByRef is what the next page reserves for its footer.
                _stbCurrentPage.Append(GetFooter(iFooterHeight, False))
            Loop
            ' The last page is still in the builder when the loop ends, so it is appended here.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
            ' With three pages, %PageNo% becomes 1, 2 and 3 on each page in turn and %NumPages%
            ' becomes 3 on all of them.
            For i = 0 To _sPages.Length - 1
                _stbCurrentPage = New System.Text.StringBuilder(_sPages(i))
                _stbCurrentPage.Replace("%PageNo%", i + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(i) = _stbCurrentPage.ToString
            Next

            ' Only the first page's markup is passed for image loading into the shared table.
            clsPrinting.GetPrintingImages(_sPages(0), _hstImages, _typConnection)

            Dim objPrint As New Print_Preview.PrintPreview(False)
            ' SuppressErrors is set on the PrintPreview class rather than on this object.
            If _typConnection.chlHandler.SuppressMessages = True Then PrintPreview.SuppressErrors = True
            If bPreview = True Then
                ' Superusers get the preview in editing mode.
                If _typConnection.chlHandler.SecurityObject.IsSuperUser = True Then
                    objPrint.EditingMode = True
                End If
                With _typDebtorAccount
                    Dim typPrintOption As Print_Preview.PrintingOptions = clsPrintingOption.GetDebtorStatementPrintingOption(.ID, .DebtorNo, .DebtorName, _typPeriod, _typConnection)

                    objPrint.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, typPrintOption)
                End With
                'finished preview
            ElseIf sPDFPath <> "" Then
                objPrint.PrintToPDF(sPDFPath, _sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            ElseIf sPDFPath = "" Then
                _msStream = New IO.MemoryStream
                _msStream = objPrint.PrintToStream(Print_Preview.EnumExportType.PDF, _sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            End If
            ' Print_Preview reports errors through its shared ErrorException. It is passed to the
            ' handler and cleared so that it is not reported again on a later call.
            If Not PrintPreview.ErrorException Is Nothing Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
                PrintPreview.ErrorException = Nothing
            End If

            ' Runs after every output route, preview included, and only when nothing before it
            ' threw.
            clsDebtorTransaction.UpdateStatementedFlag(_typDebtorAccount.ID, _typPeriod.ID, _bIncludeChildren, _typConnection)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Clearing the array makes callers see zero pages, which PrintDebtorAccountToPDF reads
            ' as failure.
            ReDim _sPages(-1)
        End Try
        Return _sPages
    End Function
    ''' <summary>
    ''' Generates the statement and returns the shared _msStream. The standard path passes bPreview
    ''' through: with False and no path, PrintDocument refills _msStream. An exception returns the
    ''' empty stream created on entry.
    ''' </summary>
    Private Function PrintDocument_Stream(ByVal bPreview As Boolean, ByVal typPeriod As cls_FMS_GL_Calendar) As IO.MemoryStream
        PrintDocument_Stream = New IO.MemoryStream
        Try
            If _bInvoiceDetsOnly Then
                PrintDocument_InvoiceOnly(True, typPeriod)
            Else
                PrintDocument(bPreview, typPeriod)
            End If

            PrintDocument_Stream = _msStream
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ReDim _sPages(-1)
        End Try
    End Function


    ''' <summary>
    ''' Builds the header markup from the DocumentHeader template and returns its height ByRef.
    ''' Debtor, company, period, bank, terms and print-date tokens are filled in, mostly HtmlEncoded
    ''' so that characters such as &amp; and &lt; do not break the markup. It also sets
    ''' _sCompanyInfo and possibly the shared page height.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer) As String
        GetHeader = ""
        Try
            Dim sealHeader As New Text.StringBuilder
            Dim typDebtorPostal As cls_Address
            Dim typCompanyPost As cls_Address
            Dim typDebtorTels() As cls_Telephone

            Dim sCompanyDets As String = ""
            Dim sCompanyDets_REM As String = ""
            Dim sDebtorDetailsBasic As String = ""
            Dim sDebtorDetailsCode As String = ""
            Dim sDebtorDetails As String = ""
            Dim sDebtorDetailsNoCode As String = ""
            Dim sCompanyABN As String = ""
            Dim sCompanyAddressOnly As String = ""

            Dim iPageHeight As Integer = 0

            ' iPageHeight stays 0 when the template has no page height or is missing, so the
            ' shared height is then left alone.
            sealHeader.Append(GetReportXML("DocumentHeader", iSectionHeight, iPageHeight))
            If iPageHeight > 0 Then _decPageHeight = iPageHeight

            typDebtorPostal = _typDebtorAccount.PostalAddress
            typDebtorTels = clsTelephone.Populate_Telephone(_typConnection, ReferenceType.Debtor, _typDebtorAccount.ID)

            typCompanyPost = _typCompanyInfo.PostalAddress

            ' The LongStates module switches addresses to full state descriptions with comma
            ' separators. Otherwise the state code is upper-cased and separated by spaces.
            If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.LongStates, _typConnection, False) = True Then ' Module Installed  Long State Names

                ' Company details here are name, address, suburb/state/postcode and country, with
                ' no ABN line, unlike the other branch.
                sCompanyDets = _typCompanyInfo.Name & vbNewLine
                sCompanyDets &= typCompanyPost.Address & vbNewLine
                sCompanyDets &= typCompanyPost.Suburb & ", " & typCompanyPost._StateDescription & ", " & typCompanyPost.Postcode
                sCompanyDets &= vbNewLine & typCompanyPost._CountryDescription

                ' In this branch %CompanyABN% is the bare ABN.
                sCompanyABN = _typCompanyInfo.ABN

                _sCompanyInfo = _typCompanyInfo.Name & vbNewLine
                _sCompanyInfo &= typCompanyPost.Address & vbNewLine
                _sCompanyInfo &= typCompanyPost.Suburb & ", " & typCompanyPost._StateDescription & ", " & typCompanyPost.Postcode

                sCompanyAddressOnly = typCompanyPost.Address & vbNewLine
                sCompanyAddressOnly &= typCompanyPost.Suburb & ", "
                sCompanyAddressOnly &= typCompanyPost._StateDescription & ", " & typCompanyPost.Postcode

                sCompanyDets_REM = _typCompanyInfo.Name & vbNewLine
                sCompanyDets_REM &= typCompanyPost.Address & vbNewLine
                sCompanyDets_REM &= typCompanyPost.Suburb & ", " & typCompanyPost._StateDescription & ", " & typCompanyPost.Postcode

                sDebtorDetailsBasic = _typDebtorAccount.DebtorName & vbNewLine
                sDebtorDetailsBasic &= typDebtorPostal.Address & vbNewLine
                sDebtorDetailsBasic &= typDebtorPostal.Suburb & ", " & typDebtorPostal._StateDescription & ", " & typDebtorPostal.Postcode

                sDebtorDetailsCode = _typDebtorAccount.DebtorNo & vbNewLine & sDebtorDetailsBasic

                sDebtorDetailsNoCode = sDebtorDetailsBasic & vbNewLine & typDebtorPostal._CountryDescription

                sDebtorDetails = _typDebtorAccount.DebtorNo & vbNewLine & sDebtorDetailsNoCode
            Else
                sCompanyDets = _typCompanyInfo.Name & vbNewLine
                ' The short-state branch puts an "ABN " line inside the company details.
                sCompanyDets &= "ABN " & _typCompanyInfo.ABN & vbNewLine
                sCompanyDets &= typCompanyPost.Address & vbNewLine
                sCompanyDets &= typCompanyPost.Suburb & " " & UCase(typCompanyPost._StateCode) & " " & typCompanyPost.Postcode
                sCompanyDets &= vbNewLine & typCompanyPost._CountryDescription

                ' Here %CompanyABN% carries the company name as well, as "Name   ABN:- value".
                sCompanyABN = _typCompanyInfo.Name & "   ABN:- " & _typCompanyInfo.ABN

                _sCompanyInfo = _typCompanyInfo.Name & vbNewLine
                _sCompanyInfo &= typCompanyPost.Address & vbNewLine
                _sCompanyInfo &= typCompanyPost.Suburb & " " & UCase(typCompanyPost._StateCode) & " " & typCompanyPost.Postcode

                sCompanyAddressOnly = typCompanyPost.Address & vbNewLine
                sCompanyAddressOnly &= typCompanyPost.Suburb & ", "
                sCompanyAddressOnly &= UCase(typCompanyPost._StateCode) & " " & typCompanyPost.Postcode

                sCompanyDets_REM = _typCompanyInfo.Name & vbNewLine
                sCompanyDets_REM &= typCompanyPost.Address & vbNewLine
                sCompanyDets_REM &= typCompanyPost.Suburb & " " & UCase(typCompanyPost._StateCode) & " " & typCompanyPost.Postcode

                sDebtorDetailsBasic = _typDebtorAccount.DebtorName & vbNewLine
                sDebtorDetailsBasic &= typDebtorPostal.Address & vbNewLine
                sDebtorDetailsBasic &= typDebtorPostal.Suburb & " " & UCase(typDebtorPostal._StateCode) & " " & typDebtorPostal.Postcode

                sDebtorDetailsCode = _typDebtorAccount.DebtorNo & vbNewLine & sDebtorDetailsBasic

                sDebtorDetailsNoCode = sDebtorDetailsBasic & vbNewLine & typDebtorPostal._CountryDescription

                sDebtorDetails = _typDebtorAccount.DebtorNo & vbNewLine & sDebtorDetailsNoCode
            End If

            ' Longer tokens such as %DebtorDetailsNoCode% are not hit by shorter ones like
            ' %DebtorDetails%, because each token ends with its own %.
            sealHeader.Replace("%DebtorNo%", System.Web.HttpUtility.HtmlEncode(_typDebtorAccount.DebtorNo))

            sealHeader.Replace("%DebtorName%", System.Web.HttpUtility.HtmlEncode(_typDebtorAccount.DebtorName))
            sealHeader.Replace("%DebtorDetailsBasic%", System.Web.HttpUtility.HtmlEncode(sDebtorDetailsBasic))
            sealHeader.Replace("%DebtorDetails%", System.Web.HttpUtility.HtmlEncode(sDebtorDetails))
            sealHeader.Replace("%DebtorDetailsNoCode%", System.Web.HttpUtility.HtmlEncode(sDebtorDetailsNoCode))
            sealHeader.Replace("%DebtorDetailsCode%", System.Web.HttpUtility.HtmlEncode(sDebtorDetailsCode))

            sealHeader.Replace("%EmailAddress%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.EmailAddress))
            sealHeader.Replace("%WebAddress%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.WebAddress))
            sealHeader.Replace("%CompanyPhone%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            sealHeader.Replace("%CompanyFax%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))
            ' Phone and fax come from the debtor's telephone list through GetDefaultPhoneFax.
            sealHeader.Replace("%DebtorPhone%", clsTelephone.GetDefaultPhoneFax(typDebtorTels, TelephoneType.Phone, _typConnection))
            sealHeader.Replace("%DebtorFax%", clsTelephone.GetDefaultPhoneFax(typDebtorTels, TelephoneType.Fax, _typConnection))
            sealHeader.Replace("%DebtorABN%", System.Web.HttpUtility.HtmlEncode(_typDebtorAccount.ABN))
            sealHeader.Replace("%DebtorBranch%", System.Web.HttpUtility.HtmlEncode(_typDebtorAccount.CompBranch))
            sealHeader.Replace("%DebtorPostContact%", System.Web.HttpUtility.HtmlEncode(_typDebtorAccount.PostalContactPerson))
            sealHeader.Replace("%DebtorOperContact%", System.Web.HttpUtility.HtmlEncode(_typDebtorAccount.OperationalContactPerson))

            sealHeader.Replace("%StatementPeriod%", System.Web.HttpUtility.HtmlEncode(_typPeriod.PeriodName))
            sealHeader.Replace("%StatementEndDate%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(_typPeriod.PeriodEndDate, "DATE_Short")))

            sealHeader.Replace("%CompanyABN%", System.Web.HttpUtility.HtmlEncode(sCompanyABN))
            sealHeader.Replace("%CompanyABNOnly%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            sealHeader.Replace("%CompanyBranch%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.CompBranch))
            sealHeader.Replace("%CompanyInfo%", System.Web.HttpUtility.HtmlEncode(_sCompanyInfo))
            sealHeader.Replace("%CompanyDets%", System.Web.HttpUtility.HtmlEncode(sCompanyDets))
            sealHeader.Replace("%CompanyDets_Remitt%", System.Web.HttpUtility.HtmlEncode(sCompanyDets_REM))
            sealHeader.Replace("%CompanyAddressOnly%", System.Web.HttpUtility.HtmlEncode(sCompanyAddressOnly))

            ' Terms are optional on the debtor. Without them, both tokens are blanked so no raw
            ' placeholder is printed.
            If _typDebtorAccount._TradingTerms IsNot Nothing Then
                sealHeader.Replace("%DebtorTerms%", _typDebtorAccount._TradingTerms.Code)
                sealHeader.Replace("%DebtorTermsDesc%", _typDebtorAccount._TradingTerms.Description)
            Else
                sealHeader.Replace("%DebtorTerms%", "")
                sealHeader.Replace("%DebtorTermsDesc%", "")
            End If
            ' Bank details are filled only when both the bank account and its bank are present.
            ' Otherwise all four tokens are blanked.
            If _typCompanyInfo._BankAccount IsNot Nothing AndAlso _typCompanyInfo._BankAccount._FMS_BANK IsNot Nothing Then
                sealHeader.Replace("%AccountName%", _typCompanyInfo._BankAccount.AccountName)
                sealHeader.Replace("%AccountNo%", _typCompanyInfo._BankAccount.AccountNo)
                sealHeader.Replace("%BankName%", _typCompanyInfo._BankAccount._FMS_BANK.Description)
                sealHeader.Replace("%BSBNo%", _typCompanyInfo._BankAccount.BSBNo)
            Else
                sealHeader.Replace("%AccountName%", "")
                sealHeader.Replace("%AccountNo%", "")
                sealHeader.Replace("%BankName%", "")
                sealHeader.Replace("%BSBNo%", "")
            End If

            ' The print date format is looked up under DEBTORSTATEMENT_PRINTDATE through
            ' clsFormat.FormatNumericValue.
            sealHeader.Replace("%PrintDate%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(Now, clsFormat.FormatNumericValue("DEBTORSTATEMENT_PRINTDATE", _typConnection, "DATE_Short"))))

            GetHeader = sealHeader.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds the PageFooter or DocumentFooter markup depending on _bMoreToCome and returns its
    ''' height ByRef. Only the final footer, when not just measuring, gets ageing, company and bank
    ''' tokens filled; %PrintDate% is filled on every footer.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer, ByVal bDoNoGetAgeings As Boolean) As String
        GetFooter = ""
        Try
            Dim sealFooter As New Text.StringBuilder
            Dim dtsAgeings As DataSet
            Dim typCompBank As cls_FMS_BankAccount
            Dim decCurrent As Decimal
            Dim dec30Days As Decimal
            Dim dec60Days As Decimal
            Dim dec90Days As Decimal
            Dim dec120Days As Decimal
            Dim decBalance As Decimal

            ' The company bank account is loaded on every call, including the measuring call.
            typCompBank = clsBankAccount.GetFMS_BankAccount(_typCompanyInfo.BankAccountID, _typConnection)

            If _bMoreToCome = True Then
                sealFooter.Append(GetReportXML("PageFooter", iSectionHeight))
            Else
                sealFooter.Append(GetReportXML("DocumentFooter", iSectionHeight))
            End If

            ' Ageing is queried once per statement, for the last page only, and includes children
            ' when _bIncludeChildren is set.
            If _bMoreToCome = False And (bDoNoGetAgeings = False) Then
                dtsAgeings = clsDebtorTransaction.GetAgeings(_typDebtorAccount.ID, _typPeriod.GLPeriod, _bIncludeChildren, _typConnection)
                ' If the ageing query returns no row or fails, all amounts stay 0 and print as
                ' zero currency values.
                If _typConnection.dbcConnector.DatasetIsEmpty(dtsAgeings) = LANTAVIA.Enums.TrueFalseErrorType.False Then
                    With dtsAgeings.Tables(0).Rows(0)
                        decBalance = .Item("Balance")
                        decCurrent = .Item("Current")
                        dec30Days = .Item("30Days")
                        dec60Days = .Item("60Days")
                        dec90Days = .Item("90Days")
                        dec120Days = .Item("120Days")
                    End With
                End If

                sealFooter.Replace("%OVERDUE120%", _typConnection.mlpProcessor.FormatNumber(dec120Days, "Currency"))
                sealFooter.Replace("%OVERDUE90%", _typConnection.mlpProcessor.FormatNumber(dec90Days, "Currency"))
                sealFooter.Replace("%OVERDUE60%", _typConnection.mlpProcessor.FormatNumber(dec60Days, "Currency"))
                sealFooter.Replace("%OVERDUE30%", _typConnection.mlpProcessor.FormatNumber(dec30Days, "Currency"))

                ' Overdue is the sum of the 30, 60, 90 and 120 day buckets. For example, 100 + 50
                ' + 0 + 25 prints 175.
                sealFooter.Replace("%Overdue%", _typConnection.mlpProcessor.FormatNumber(dec30Days + dec60Days + dec90Days + dec120Days, "Currency"))

                sealFooter.Replace("%CURRENT%", _typConnection.mlpProcessor.FormatNumber(decCurrent, "Currency"))
                sealFooter.Replace("%TOTALDUE%", _typConnection.mlpProcessor.FormatNumber(decBalance, "Currency"))

                sealFooter.Replace("%CompanyInfo%", System.Web.HttpUtility.HtmlEncode(_sCompanyInfo))

                sealFooter.Replace("%CompBankName%", System.Web.HttpUtility.HtmlEncode(_typConnection.prmParameters.GetParamID("FMS_BANK", SearchParam_Types.Digit, typCompBank.BankID, SearchParam_SortByTypes.Description)))
                sealFooter.Replace("%AccountName%", System.Web.HttpUtility.HtmlEncode(typCompBank.AccountName))
                sealFooter.Replace("%CompBSB%", System.Web.HttpUtility.HtmlEncode(typCompBank.BSBNo))
                sealFooter.Replace("%CompBankAccount%", System.Web.HttpUtility.HtmlEncode(typCompBank.AccountNo))

            End If
            sealFooter.Replace("%PrintDate%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(Now, clsFormat.FormatNumericValue("DEBTORSTATEMENT_PRINTDATE", _typConnection, "DATE_Short"))))

            GetFooter = sealFooter.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Produces the line markup for one page within iAvailable height and adds the height used to
    ''' iSectionHeight. The parent's rows come first, then each child's under its own heading,
    ''' resuming from the saved counters and flags. It sets _bMoreToCome when a row or child heading
    ''' did not fit.
    ''' </summary>
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        GetLines = ""
        Try
            Dim sealLines As New Text.StringBuilder
            Dim sSQL As String = ""
            Dim sLineDebtorXML As String = ""
            Dim iLineDebtorHeight As Integer
            Dim iLineHeight As Integer

            Dim lDebtorID As Long
            Dim intLineY1 As Integer

            ' Child and parent headings use the DebtorName template, and its height is counted
            ' against the page.
            sLineDebtorXML = GetReportXML("DebtorName", iLineDebtorHeight)
            lDebtorID = _typDebtorAccount.ID

            ' Lines start directly below the header.
            intLineY1 = _iCurrPageHeight

            'Setup Transaction Settings
            If _bLinesContinued = False And _bHasPrintedParent = False Then
                ' The parent query runs only on its first page, not on continuation pages or after
                ' the parent is finished.
                sSQL = _sTransSQL.Replace("%DEBTOR_ID%", _typDebtorAccount.ID)
                sSQL = sSQL.Replace("%PERIOD%", _typConnection.dbcConnector.Str2SQL(_typPeriod.GLPeriod))
                sSQL = sSQL.Replace("%LangID%", _typConnection.chlHandler.Language.CurrentLanguageID)

                ' Children are queried one by one below, so the parent query asks for child
                ' debtors with 0.
                sSQL = sSQL.Replace("%IncludeChildDebtors%", 0)

                ' The stored SQL must accept a trailing WHERE and ORDER BY, because both are
                ' appended here.
                sSQL &= " WHERE HideOnStatement = 0 "

                If _bHideZeroBalances = True Then
                    sSQL &= " AND OS_Balance <> 0"
                End If

                sSQL &= " ORDER BY Reference,DocType,RecDate "

                _dtsTransactions = _typConnection.dbcConnector.GetDataSet(sSQL)
                ' With no rows the parent is marked done at once, so only children print and no
                ' parent heading appears.
                Select Case _typConnection.dbcConnector.DatasetIsEmpty(_dtsTransactions)
                    Case TrueFalseErrorType.True
                        _bHasPrintedParent = True
                    Case TrueFalseErrorType.False
                    Case LANTAVIA.Enums.TrueFalseErrorType.ErrorOccurred
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return ""
                End Select

                _dtvTransactions = New DataView(_dtsTransactions.Tables(0))
            End If

            If _bHasPrintedParent = False Then


                ' The parent heading is shown only when children follow, and not again on a
                ' continuation page.
                If _typDebtorAccount.IsParent = YesNoType.Yes And _bLinesContinued = False And _bIncludeChildren Then
                    sealLines.Append(sLineDebtorXML)
                    sealLines.Replace("%DebtorName%", System.Web.HttpUtility.HtmlEncode(_typDebtorAccount.DebtorName))
                    sealLines.Replace("%DebtorNo%", System.Web.HttpUtility.HtmlEncode(_typDebtorAccount.DebtorNo))
                    sealLines.Replace("%LineY1%", intLineY1)
                    intLineY1 += iLineDebtorHeight
                    iSectionHeight += iLineDebtorHeight
                    iAvailable -= iLineDebtorHeight
                End If


                ' Cleared before resuming, so the flag is True again only if this page also runs
                ' out of space.
                _bLinesContinued = False
                sealLines.Append(GetTransactionLines(intLineY1, iAvailable, iLineHeight))
                intLineY1 += iLineHeight
                iSectionHeight += iLineHeight
                iAvailable -= iLineHeight
                iLineHeight = 0
                ' The parent counts as done only when all its rows fitted on this page.
                If _bMoreToCome = False Then _bHasPrintedParent = True
            End If

            ' Children start only once the parent section has finished on this page.
            If _bMoreToCome = False Then
                If _typDebtorAccount.IsParent And _bIncludeChildren Then
                    ' The field is the loop variable, so the loop resumes at the child that was
                    ' cut off and does nothing once all children are done.
                    For _iDebtorCounter = _iDebtorCounter To _typDebtorChildren.Length - 1


                        If _bLinesContinued = False Then
                            'setup transaction settings
                            _iLineCounter = 0
                            ' A new child restarts at row 0 and gets its own query. The statement
                            ' has no OS_Balance filter and is ordered by TxnDate, where the
                            ' parent's is ordered by RecDate.
                            sSQL = _sTransSQL.Replace("%DEBTOR_ID%", _typDebtorChildren(_iDebtorCounter).ID)
                            sSQL = sSQL.Replace("%PERIOD%", _typConnection.dbcConnector.Str2SQL(_typPeriod.GLPeriod))
                            sSQL = sSQL.Replace("%LangID%", _typConnection.chlHandler.Language.CurrentLanguageID)
                            sSQL = sSQL.Replace("%IncludeChildDebtors%", 0)
                            ' Children use the same hidden-on-statement filter as the parent.
                            sSQL &= " WHERE HideOnStatement = 0 "
                            sSQL &= " ORDER BY Reference,DocType,TxnDate "
                            _dtsTransactions = _typConnection.dbcConnector.GetDataSet(sSQL)
                            Select Case _typConnection.dbcConnector.DatasetIsEmpty(_dtsTransactions)
                                Case TrueFalseErrorType.True
                                Case TrueFalseErrorType.False
                                    _dtvTransactions = New DataView(_dtsTransactions.Tables(0))
                                    If iAvailable < iLineDebtorHeight + 5 Then  'Do Page break Cater for break if Debtor Total Due will not fit on Available space. Should allow for at least one transaction
                                        ' With 15 units left and a 12-unit heading, 15 < 17 breaks
                                        ' the page before the heading. _iLineCounter is already 0,
                                        ' so the next page starts this child from its first row
                                        ' without querying again.
                                        _bMoreToCome = True
                                        _bLinesContinued = True
                                        Exit For
                                    End If
                                Case LANTAVIA.Enums.TrueFalseErrorType.ErrorOccurred
                                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                    Return ""
                            End Select

                        End If

                        ' A child with no rows gets no heading. A continued child gets its heading
                        ' repeated at the top of the new page.
                        If _bLinesContinued = True Or _dtsTransactions.Tables(0).Rows.Count > 0 Then
                            sealLines.Append(sLineDebtorXML)
                            sealLines.Replace("%DebtorName%", System.Web.HttpUtility.HtmlEncode(_typDebtorChildren(_iDebtorCounter).DebtorName))
                            sealLines.Replace("%DebtorNo%", System.Web.HttpUtility.HtmlEncode(_typDebtorChildren(_iDebtorCounter).DebtorNo))
                            sealLines.Replace("%LineY1%", intLineY1)
                            intLineY1 += iLineDebtorHeight
                            iSectionHeight += iLineDebtorHeight
                            iAvailable -= iLineDebtorHeight

                            sealLines.Append(GetTransactionLines(intLineY1, iAvailable, iLineHeight))
                            intLineY1 += iLineHeight
                            iSectionHeight += iLineHeight
                            iAvailable -= iLineHeight
                            iLineHeight = 0


                            ' Exit For leaves _iDebtorCounter on this child, so the next page
                            ' continues it.
                            If _bMoreToCome = True Then
                                Exit For
                            End If
                        End If

                        ' Reached only when the child finished on this page, which clears
                        ' continuation so the next child is queried.
                        If _bMoreToCome = False Then
                            _bLinesContinued = False
                        End If
                    Next

                End If

            End If

            GetLines = sealLines.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Appends rows of _dtsTransactions from _iLineCounter onward while the LineDetail height still
    ''' fits in iAvailable. Each row's actual height goes into iSectionHeight and advances the Y
    ''' position. It stops with _bMoreToCome and _bLinesContinued set when a row does not fit.
    ''' </summary>
    Private Function GetTransactionLines(ByVal iHeight As Integer, ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        Dim lineStringBuilder As New Text.StringBuilder
        Try
            Dim sLineXML As String = ""
            Dim iLineHeight As Integer

            ' The fit check uses the LineDetail height, while GetLine may return a taller height
            ' for alternate or balance templates.
            sLineXML = GetReportXML("LineDetail", iLineHeight)
            For _iLineCounter = _iLineCounter To _dtsTransactions.Tables(0).Rows.Count - 1
                If iLineHeight > iAvailable Then   'this may need to check iHeight instead of iAvailable
                    ' With 110 units and 12-unit lines, nine rows use 108. The 2 units left are
                    ' less than 12, so the tenth row moves to the next page.
                    _bMoreToCome = True
                    _bLinesContinued = True
                    Exit For
                End If
                Dim i As Integer = iLineHeight 'Otherwise it changes to a byref parameter
                lineStringBuilder.Append(GetLine(iHeight, sLineXML, i))
                ' Advances the next row's Y position and reduces the space left by the height
                ' actually drawn.
                iHeight += i
                iSectionHeight += i
                iAvailable -= i

            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lineStringBuilder.ToString
    End Function

    ''' <summary>
    ''' Fills one line template from the current row (_iLineCounter) at Y iHeight. The height of any
    ''' alternate template chosen is returned through iThisLineHeight. With
    ''' USE_STATEMENT_ALT_LINE_FOR_PAYMENT on, document lines with payments and payment lines get
    ''' their own templates, and the last payment of a document adds a balance block below it.
    ''' </summary>
    Private Function GetLine(ByVal iHeight As Integer, ByVal sLineXML As String, ByRef iThisLineHeight As Integer) As String
        GetLine = ""
        Try
            Dim lineStringBuilder As New Text.StringBuilder
            Dim decTxnAmount As Decimal
            Dim bShowBal As Boolean
            Dim iBalanceHeight As Integer
            Dim drTxn As DataRow
            drTxn = _dtsTransactions.Tables(0).Rows(_iLineCounter)


            If _typDefaultValueVar.GetValue_DefaultValue("USE_STATEMENT_ALT_LINE_FOR_PAYMENT") = clsYesNoVar.Yes(_typConnection) Then
                ' A row whose PaymentReferenceID is 0 or equals its DocumentReferenceID is the
                ' document's own row. It switches to the InvWithPayment template only when other
                ' rows share its document reference and type.
                If drTxn.Item("PaymentReferenceID") = 0 Or (drTxn.Item("PaymentReferenceID") = drTxn.Item("DocumentReferenceID")) Then
                    _dtvTransactions.RowFilter = "DocumentReferenceID = " & drTxn.Item("DocumentReferenceID") & " AND DocumentTypeID = " & drTxn.Item("DocumentTypeID")
                    If _dtvTransactions.Count > 1 Then
                        sLineXML = GetReportXML("LineDetail_InvWithPayment", iThisLineHeight)
                    End If
                Else
                    ' Any other row is a payment. If no later row belongs to the same document,
                    ' the balance block is added, with the document's outstanding balance copied
                    ' in first.
                    sLineXML = GetReportXML("LineDetail_Payment", iThisLineHeight)
                    If IsLastLineofDocument() = True Then
                        bShowBal = True
                        PopulateCurrentOutstanding()
                    End If

                End If
            End If

            lineStringBuilder.Append(sLineXML)

            ' The main template's %LineY1% is filled first. Then the balance block is appended,
            ' and its %LineY1% is filled with Y moved down by the main line's height.
            lineStringBuilder.Replace("%LineY1%", iHeight)

            If bShowBal = True Then
                lineStringBuilder.Append(GetReportXML("LineDetail_Balance", iBalanceHeight))
                iThisLineHeight += iBalanceHeight
                iHeight += iBalanceHeight
                lineStringBuilder.Replace("%LineY1%", iHeight)
            End If
            ' LineYPlus positions are set from the final Y, which is past the balance block when
            ' one was added.
            clsCommonFunctions.SetXMLPosition(lineStringBuilder, "LineYPlus", iHeight, _typConnection)


            lineStringBuilder.Replace("%RecDate%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(drTxn.Item("RecDate"), "DATE_Short")))
            lineStringBuilder.Replace("%RecDate_DDMMYY%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(drTxn.Item("RecDate"), "DATE_DDMMYY")))
            lineStringBuilder.Replace("%TransType%", System.Web.HttpUtility.HtmlEncode(drTxn.Item("TransType").ToString))
            ' Positive amounts go to the debit column and others to credit as a positive number:
            ' -50 prints 50.00 under credit. A zero amount lands in the credit column.
            If drTxn.Item("TxnAmount") > 0 Then
                decTxnAmount = drTxn.Item("TxnAmount")
                lineStringBuilder.Replace("%Debit%", _typConnection.mlpProcessor.FormatNumber(decTxnAmount, "Currency"))
                lineStringBuilder.Replace("%Credit%", " ")
            Else
                lineStringBuilder.Replace("%Debit%", " ")
                decTxnAmount = drTxn.Item("TxnAmount") * (-1)
                lineStringBuilder.Replace("%Credit%", _typConnection.mlpProcessor.FormatNumber(decTxnAmount, "Currency"))
            End If

            ' %TxnAmount% keeps the original sign, unlike the debit and credit columns.
            decTxnAmount = drTxn.Item("TxnAmount")
            lineStringBuilder.Replace("%TxnAmount%", _typConnection.mlpProcessor.FormatNumber(decTxnAmount, "Currency"))

            ' Rows with OtherReference show it as the reference and, when they carry a balance and
            ' their payment reference is absent or the same, fill the Re tokens from this row.
            If Not IsDBNull(drTxn.Item("OtherReference")) Then
                lineStringBuilder.Replace("%Reference%", System.Web.HttpUtility.HtmlEncode(drTxn.Item("OtherReference").ToString))
                If Not IsDBNull(drTxn.Item("OS_BALANCE")) Then ' do not display balance for credits on invoice
                    If IsDBNull(drTxn.Item("PymtReference")) OrElse drTxn.Item("PymtReference") = drTxn.Item("OtherReference") Then
                        lineStringBuilder.Replace("%ReRecDate%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(drTxn.Item("RecDate"), "DATE_Short")))
                        lineStringBuilder.Replace("%ReRecDate_DDMMYY%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(drTxn.Item("RecDate"), "DATE_DDMMYY")))
                        lineStringBuilder.Replace("%ReReference%", System.Web.HttpUtility.HtmlEncode(drTxn.Item("Reference").ToString))
                        lineStringBuilder.Replace("%ReTransType%", System.Web.HttpUtility.HtmlEncode(drTxn.Item("TransType").ToString))
                        decTxnAmount = drTxn.Item("OS_BALANCE")
                        lineStringBuilder.Replace("%Re_Balance%", _typConnection.mlpProcessor.FormatNumber(decTxnAmount, "Currency"))
                    End If
                End If
            Else
                ' Rows without OtherReference show the payment reference indented by three spaces.
                lineStringBuilder.Replace("%Reference%", System.Web.HttpUtility.HtmlEncode("   " & drTxn.Item("PymtReference").ToString))
            End If

            ' In alternate payment mode, the Re reference and type come from this row's Reference
            ' and from the first row of its document group.
            If _typDefaultValueVar.GetValue_DefaultValue("USE_STATEMENT_ALT_LINE_FOR_PAYMENT") = clsYesNoVar.Yes(_typConnection) Then
                lineStringBuilder.Replace("%ReReference%", System.Web.HttpUtility.HtmlEncode(drTxn.Item("Reference").ToString))
                lineStringBuilder.Replace("%ReTransType%", System.Web.HttpUtility.HtmlEncode(GetOrigTransType()))
            End If

            If _dtsTransactions.Tables(0).Columns.Item("ChassisNo") IsNot Nothing Then
                If Not IsDBNull(drTxn.Item("ChassisNo")) Then
                    lineStringBuilder.Replace("%ChassisNo%", System.Web.HttpUtility.HtmlEncode(drTxn.Item("ChassisNo").ToString))
                Else
                    lineStringBuilder.Replace("%ChassisNo%", " ")
                End If
            Else
                lineStringBuilder.Replace("%ChassisNo%", " ")
            End If

            If _dtsTransactions.Tables(0).Columns.Contains("OtherDocumentReference") Then
                lineStringBuilder.Replace("%DocReference%", System.Web.HttpUtility.HtmlEncode(drTxn.Item("OtherDocumentReference").ToString))
            Else
                lineStringBuilder.Replace("%DocReference%", "")
            End If

            ' Blanks only the Re tokens still left, because a Replace on a token that was already
            ' filled finds nothing. These lines must stay after the conditional fills.
            lineStringBuilder.Replace("%ReRecDate%", " ")
            lineStringBuilder.Replace("%ReRecDate_DDMMYY%", " ")
            lineStringBuilder.Replace("%ReReference%", " ")
            lineStringBuilder.Replace("%ReTransType%", "")


            lineStringBuilder.Replace("%Re_Balance%", " ")

            ' A NULL balance prints as a blank, not as zero.
            If IsDBNull(drTxn.Item("OS_BALANCE")) Then
                lineStringBuilder.Replace("%OS_BALANCE%", " ")
            Else
                decTxnAmount = drTxn.Item("OS_BALANCE")
                lineStringBuilder.Replace("%OS_BALANCE%", _typConnection.mlpProcessor.FormatNumber(decTxnAmount, "Currency"))
            End If

            drTxn = Nothing
            Return lineStringBuilder.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' True when the current row is the table's last row, or when the next row belongs to another
    ''' document (a different reference ID or type). Only adjacent rows are compared, so the
    ''' grouping relies on the query's ORDER BY. Returns False after an error.
    ''' </summary>
    Private Function IsLastLineofDocument() As Boolean
        Dim drFirst As DataRow
        Try
            drFirst = _dtsTransactions.Tables(0).Rows(_iLineCounter)
            If _iLineCounter < _dtsTransactions.Tables(0).Rows.Count - 1 Then
                With _dtsTransactions.Tables(0).Rows(_iLineCounter + 1)
                    If .Item("DocumentReferenceID") = drFirst.Item("DocumentReferenceID") AndAlso .Item("DocumentTypeID") = drFirst.Item("DocumentTypeID") Then
                        Return False
                    End If
                End With
            End If

            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes the OS_BALANCE of the first table row of the current row's document into the current
    ''' row. GetLine reads that column from the same row afterwards, so the payment line and balance
    ''' block show the document's balance.
    ''' </summary>
    Private Sub PopulateCurrentOutstanding()
        Try
            Dim drFirst As DataRow
            drFirst = _dtsTransactions.Tables(0).Rows(_iLineCounter)
            _dtvTransactions.RowFilter = "DocumentReferenceID = " & drFirst.Item("DocumentReferenceID") & " AND DocumentTypeID = " & drFirst.Item("DocumentTypeID")
            If _dtvTransactions.Count > 0 Then
                drFirst.Item("OS_BALANCE") = _dtvTransactions.Item(0).Item("OS_BALANCE")
            End If
            drFirst = Nothing
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the TransType of the first row of the current row's document, used as the original
    ''' type on payment lines. Returns Nothing when no row matches or the lookup throws.
    ''' </summary>
    Private Function GetOrigTransType() As String
        Dim drFirst As DataRow
        Try
            drFirst = _dtsTransactions.Tables(0).Rows(_iLineCounter)
            _dtvTransactions.RowFilter = "DocumentReferenceID = " & drFirst.Item("DocumentReferenceID") & " AND DocumentTypeID = " & drFirst.Item("DocumentTypeID")
            If _dtvTransactions.Count > 0 Then
                Return _dtvTransactions.Item(0).Item("TransType").ToString
            End If
            drFirst = Nothing
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Invoice-only twin of PrintDocument. It has the same paging, output and statemented-flag
    ''' steps, but builds its header, lines and footer with the _InvOnly routines.
    ''' </summary>
    Private Function PrintDocument_InvoiceOnly(ByVal bPreview As Boolean, ByVal typPeriod As cls_FMS_GL_Calendar, Optional ByVal sPDFPath As String = "") As String()
        Try
            Dim sHeader As String = ""
            Dim iLinesHeight As Integer
            Dim iFooterHeight As Integer
            Dim iHeaderHeight As Integer
            Dim i As Integer

            _typPeriod = typPeriod
            ReDim _sPages(-1)
            ' Sets the shared page height from the template and _sCompanyInfo, as GetHeader does.
            sHeader = GetHeader_InvOnly(iHeaderHeight)
            GetFooter_InvOnly(iFooterHeight, True)
            _bMoreToCome = True
            Do While _bMoreToCome = True
                _bMoreToCome = False
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New System.Text.StringBuilder
                    _iCurrPageHeight = 0
                End If
                _iPageNumber += 1
                _stbCurrentPage.Append(sHeader)
                _iCurrPageHeight += iHeaderHeight
                iLinesHeight = 0
                ' Space for lines is the page height minus header and footer, as in PrintDocument.
                _stbCurrentPage.Append(GetLines_InvOnly(_decPageHeight - _iCurrPageHeight - iFooterHeight, iLinesHeight))
                _iCurrPageHeight += iLinesHeight
                iLinesHeight = 0

                _stbCurrentPage.Append(GetFooter_InvOnly(iFooterHeight, False))
            Loop
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
            For i = 0 To _sPages.Length - 1
                _stbCurrentPage = New System.Text.StringBuilder(_sPages(i))
                _stbCurrentPage.Replace("%PageNo%", i + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(i) = _stbCurrentPage.ToString
            Next

            clsPrinting.GetPrintingImages(_sPages(0), _hstImages, _typConnection)

            Dim objPrint As New Print_Preview.PrintPreview(False)
            If _typConnection.chlHandler.SuppressMessages = True Then PrintPreview.SuppressErrors = True
            If bPreview = True Then
                If _typConnection.chlHandler.SecurityObject.IsSuperUser = True Then
                    objPrint.EditingMode = True
                End If
                With _typDebtorAccount
                    Dim typPrintOption As Print_Preview.PrintingOptions = clsPrintingOption.GetDebtorStatementPrintingOption(.ID, .DebtorNo, .DebtorName, _typPeriod, _typConnection)
                    objPrint.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, typPrintOption)
                End With
                'finished preview
            ElseIf sPDFPath <> "" Then
                objPrint.PrintToPDF(sPDFPath, _sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            ElseIf sPDFPath = "" Then
                _msStream = New IO.MemoryStream
                _msStream = objPrint.PrintToStream(Print_Preview.EnumExportType.PDF, _sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            End If
            If Not PrintPreview.ErrorException Is Nothing Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, PrintPreview.ErrorException, MsgBoxStyle.Critical)
                PrintPreview.ErrorException = Nothing
            End If

            clsDebtorTransaction.UpdateStatementedFlag(_typDebtorAccount.ID, _typPeriod.ID, _bIncludeChildren, _typConnection)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ReDim _sPages(-1)
        End Try
        Return _sPages
    End Function
    ''' <summary>
    ''' Builds the invoice-only header. It computes the state text and separator once from the
    ''' LongStates module and uses them for company, operational and debtor addresses. It adds
    ''' one-line address forms and operational address tokens, but no period end date, terms, bank
    ''' or print-date tokens.
    ''' </summary>
    Private Function GetHeader_InvOnly(ByRef iSectionHeight As Integer) As String
        GetHeader_InvOnly = ""
        Try
            Dim sealHeader As New Text.StringBuilder
            Dim typDebtorPostal As cls_Address
            Dim typCompanyPost As cls_Address
            Dim typDebtorTels() As cls_Telephone
            Dim typCompanyOperational As cls_Address

            Dim sCompanyDets As String = ""
            Dim sCompanyDets_REM As String = ""
            Dim sDebtorDetailsBasic As String = ""
            Dim sDebtorDetailsCode As String = ""
            Dim sDebtorDetails As String = ""
            Dim sDebtorDetailsNoCode As String = ""
            Dim sCompanyAddressOnly As String = ""
            Dim sCompanyAddressOneLine As String = ""
            Dim sOperationalAddressOnly As String = ""
            Dim sOperationalAddressOneLine As String = ""
            Dim sCompState As String = ""
            Dim sOpState As String = ""
            Dim sDebState As String = ""
            Dim sSp As String = ""

            Dim iPageHeight As Integer = 0

            sealHeader.Append(GetReportXML("DocumentHeader", iSectionHeight, iPageHeight))
            If iPageHeight > 0 Then _decPageHeight = iPageHeight

            typDebtorPostal = _typDebtorAccount.PostalAddress
            typDebtorTels = clsTelephone.Populate_Telephone(_typConnection, ReferenceType.Debtor, _typDebtorAccount.ID)

            typCompanyPost = _typCompanyInfo.PostalAddress
            typCompanyOperational = _typCompanyInfo.OperationAddress

            ' With LongStates the state is its description and parts are joined by ", ". Otherwise
            ' the upper-cased code is used with " ", so "Northside", "ab" and "1234" give
            ' "Northside AB 1234".
            If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.LongStates, _typConnection, False) = True Then ' Module Installed  Long State Names
                sCompState = typCompanyPost._StateDescription
                sOpState = typCompanyOperational._StateDescription
                sDebState = typDebtorPostal._StateDescription
                sSp = ", "
            Else
                sCompState = UCase(typCompanyPost._StateCode)
                sOpState = UCase(typCompanyOperational._StateCode)
                sDebState = UCase(typDebtorPostal._StateCode)
                sSp = " "
            End If

            With typCompanyPost
                sCompanyDets = _typCompanyInfo.Name & vbNewLine
                sCompanyDets &= .Address & vbNewLine
                sCompanyDets &= .Suburb & sSp & sCompState & sSp & .Postcode
                sCompanyDets &= vbNewLine & .[_CountryDescription]

                _sCompanyInfo = _typCompanyInfo.Name & vbNewLine
                _sCompanyInfo &= .Address & vbNewLine
                _sCompanyInfo &= .Suburb & sSp & sCompState & sSp & .Postcode

                sCompanyAddressOnly = .Address & vbNewLine
                ' After the suburb a comma is always used, whatever the separator, and the
                ' separator only goes between state and postcode.
                sCompanyAddressOnly &= .Suburb & ", "
                sCompanyAddressOnly &= sCompState & sSp & .Postcode

                ' The one-line form turns line breaks inside Address into ", ", upper-cases the
                ' suburb and joins the rest with single spaces.
                sCompanyAddressOneLine = .Address.Replace(vbNewLine, ", ") & " " & .Suburb.ToUpper & " " & sCompState & " " & .Postcode
                sCompanyDets_REM = _typCompanyInfo.Name & vbNewLine
                sCompanyDets_REM &= .Address & vbNewLine
                sCompanyDets_REM &= .Suburb & sSp & sCompState & sSp & .Postcode
            End With

            With typCompanyOperational
                sOperationalAddressOnly = .Address & vbNewLine
                sOperationalAddressOnly &= .Suburb & ", "
                sOperationalAddressOnly &= sOpState & sSp & .Postcode
                sOperationalAddressOneLine = .Address.Replace(vbNewLine, ", ") & " " & .Suburb.ToUpper & " " & sOpState & " " & .Postcode
            End With

            sDebtorDetailsBasic = _typDebtorAccount.DebtorName & vbNewLine
            sDebtorDetailsBasic &= typDebtorPostal.Address & vbNewLine
            sDebtorDetailsBasic &= typDebtorPostal.Suburb & sSp & sDebState & sSp & typDebtorPostal.Postcode

            sDebtorDetailsCode = _typDebtorAccount.DebtorNo & vbNewLine & sDebtorDetailsBasic

            sDebtorDetailsNoCode = sDebtorDetailsBasic & vbNewLine & typDebtorPostal._CountryDescription

            sDebtorDetails = _typDebtorAccount.DebtorNo & vbNewLine & sDebtorDetailsNoCode

            sealHeader.Replace("%DebtorNo%", System.Web.HttpUtility.HtmlEncode(_typDebtorAccount.DebtorNo))
            sealHeader.Replace("%DebtorName%", System.Web.HttpUtility.HtmlEncode(_typDebtorAccount.DebtorName))
            sealHeader.Replace("%DebtorDetailsBasic%", System.Web.HttpUtility.HtmlEncode(sDebtorDetailsBasic))
            sealHeader.Replace("%DebtorDetails%", System.Web.HttpUtility.HtmlEncode(sDebtorDetails))
            sealHeader.Replace("%DebtorDetailsNoCode%", System.Web.HttpUtility.HtmlEncode(sDebtorDetailsNoCode))
            sealHeader.Replace("%DebtorDetailsCode%", System.Web.HttpUtility.HtmlEncode(sDebtorDetailsCode))

            sealHeader.Replace("%DebtorPhone%", clsTelephone.GetDefaultPhoneFax(typDebtorTels, TelephoneType.Phone, _typConnection))
            sealHeader.Replace("%DebtorFax%", clsTelephone.GetDefaultPhoneFax(typDebtorTels, TelephoneType.Fax, _typConnection))
            sealHeader.Replace("%DebtorABN%", System.Web.HttpUtility.HtmlEncode(_typDebtorAccount.ABN))
            sealHeader.Replace("%DebtorBranch%", System.Web.HttpUtility.HtmlEncode(_typDebtorAccount.CompBranch))
            sealHeader.Replace("%DebtorPostContact%", System.Web.HttpUtility.HtmlEncode(_typDebtorAccount.PostalContactPerson))
            sealHeader.Replace("%DebtorOperContact%", System.Web.HttpUtility.HtmlEncode(_typDebtorAccount.OperationalContactPerson))

            sealHeader.Replace("%StatementPeriod%", System.Web.HttpUtility.HtmlEncode(_typPeriod.PeriodName))

            ' Here %CompanyABN% is the bare ABN, and %CompanyName% is also available.
            sealHeader.Replace("%CompanyABN%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.ABN))
            sealHeader.Replace("%CompanyBranch%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.CompBranch))
            sealHeader.Replace("%CompanyName%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.Name))
            sealHeader.Replace("%CompanyInfo%", System.Web.HttpUtility.HtmlEncode(_sCompanyInfo))
            sealHeader.Replace("%CompanyDets%", System.Web.HttpUtility.HtmlEncode(sCompanyDets))
            sealHeader.Replace("%CompanyDets_Remitt%", System.Web.HttpUtility.HtmlEncode(sCompanyDets_REM))
            sealHeader.Replace("%CompanyAddressOnly%", System.Web.HttpUtility.HtmlEncode(sCompanyAddressOnly))
            sealHeader.Replace("%CompanyAddressOneLine%", System.Web.HttpUtility.HtmlEncode(sCompanyAddressOneLine))
            sealHeader.Replace("%OperationalAddressOnly%", System.Web.HttpUtility.HtmlEncode(sOperationalAddressOnly))
            sealHeader.Replace("%OperationalAddressOneLine%", System.Web.HttpUtility.HtmlEncode(sOperationalAddressOneLine))

            sealHeader.Replace("%EmailAddress%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.EmailAddress))
            sealHeader.Replace("%WebAddress%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.WebAddress))
            sealHeader.Replace("%CompanyPhone%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.TelephoneNo))
            sealHeader.Replace("%CompanyFax%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.FaxNo))

            GetHeader_InvOnly = sealHeader.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Invoice-only footer. It chooses page or document footer like GetFooter and, on the final
    ''' footer, fills the individual ageing buckets plus cumulative 30+, 60+ and 90+ totals. It does
    ''' not fill %Overdue% or %PrintDate%.
    ''' </summary>
    Private Function GetFooter_InvOnly(ByRef iSectionHeight As Integer, ByVal bDoNoGetAgeings As Boolean) As String
        GetFooter_InvOnly = ""
        Try
            Dim sealFooter As New Text.StringBuilder
            Dim dtsAgeings As DataSet
            Dim typCompBank As cls_FMS_BankAccount
            Dim decCurrent As Decimal
            Dim dec30Days As Decimal
            Dim dec60Days As Decimal
            Dim dec90Days As Decimal
            Dim dec120Days As Decimal
            Dim decBalance As Decimal
            Dim dec60DaysPlus As Decimal
            Dim dec30DaysPlus As Decimal
            Dim dec90DaysPlus As Decimal

            typCompBank = clsBankAccount.GetFMS_BankAccount(_typCompanyInfo.BankAccountID, _typConnection)

            If _bMoreToCome = True Then
                sealFooter.Append(GetReportXML("PageFooter", iSectionHeight))
            Else
                sealFooter.Append(GetReportXML("DocumentFooter", iSectionHeight))
            End If

            If _bMoreToCome = False And (bDoNoGetAgeings = False) Then
                dtsAgeings = clsDebtorTransaction.GetAgeings(_typDebtorAccount.ID, _typPeriod.GLPeriod, _bIncludeChildren, _typConnection)
                If _typConnection.dbcConnector.DatasetIsEmpty(dtsAgeings) = LANTAVIA.Enums.TrueFalseErrorType.False Then
                    With dtsAgeings.Tables(0).Rows(0)
                        decBalance = .Item("Balance")
                        decCurrent = .Item("Current")
                        dec30Days = .Item("30Days")
                        dec60Days = .Item("60Days")
                        dec90Days = .Item("90Days")
                        dec120Days = .Item("120Days")
                        ' Each plus total is its bucket plus every older bucket. With 30=100,
                        ' 60=50, 90=20 and 120=10, 90+ is 30, 60+ is 80 and 30+ is 180.
                        dec90DaysPlus = dec90Days + dec120Days
                        dec60DaysPlus = dec60Days + dec90DaysPlus
                        dec30DaysPlus = dec30Days + dec60DaysPlus
                    End With
                End If

                sealFooter.Replace("%OVERDUE120%", _typConnection.mlpProcessor.FormatNumber(dec120Days, "Currency"))
                sealFooter.Replace("%OVERDUE90%", _typConnection.mlpProcessor.FormatNumber(dec90Days, "Currency"))
                sealFooter.Replace("%OVERDUE60%", _typConnection.mlpProcessor.FormatNumber(dec60Days, "Currency"))
                sealFooter.Replace("%OVERDUE30%", _typConnection.mlpProcessor.FormatNumber(dec30Days, "Currency"))
                sealFooter.Replace("%OVERDUE90PLUS%", _typConnection.mlpProcessor.FormatNumber(dec90DaysPlus, "Currency"))
                sealFooter.Replace("%OVERDUE60PLUS%", _typConnection.mlpProcessor.FormatNumber(dec60DaysPlus, "Currency"))
                sealFooter.Replace("%OVERDUE30PLUS%", _typConnection.mlpProcessor.FormatNumber(dec30DaysPlus, "Currency"))
                sealFooter.Replace("%CURRENT%", _typConnection.mlpProcessor.FormatNumber(decCurrent, "Currency"))
                sealFooter.Replace("%TOTALDUE%", _typConnection.mlpProcessor.FormatNumber(decBalance, "Currency"))
                sealFooter.Replace("%CompanyInfo%", System.Web.HttpUtility.HtmlEncode(_sCompanyInfo))

                sealFooter.Replace("%CompBankName%", System.Web.HttpUtility.HtmlEncode(_typConnection.prmParameters.GetParamID("FMS_BANK", SearchParam_Types.Digit, typCompBank.BankID, SearchParam_SortByTypes.Description)))
                sealFooter.Replace("%AccountName%", System.Web.HttpUtility.HtmlEncode(typCompBank.AccountName))
                sealFooter.Replace("%CompBSB%", System.Web.HttpUtility.HtmlEncode(typCompBank.BSBNo))
                sealFooter.Replace("%CompBankAccount%", System.Web.HttpUtility.HtmlEncode(typCompBank.AccountNo))

            End If

            GetFooter_InvOnly = sealFooter.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Invoice-only counterpart of GetLines with the same resume state. It fills rows inline
    ''' through GetLine_InvOnly with one fixed LineDetail height and always skips zero outstanding
    ''' balances. It does not build _dtvTransactions, which the invoice-only line routine does not
    ''' use.
    ''' </summary>
    Private Function GetLines_InvOnly(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer) As String
        GetLines_InvOnly = ""
        Try
            Dim sealLines As New Text.StringBuilder
            Dim sSQL As String = ""
            Dim sLineDebtorXML As String = ""
            Dim iLineDebtorHeight As Integer
            Dim iLineHeight As Integer
            Dim sLineXML As String = ""

            Dim lDebtorID As Long
            Dim intLineY1 As Integer

            intLineY1 = _iCurrPageHeight
            ' Every invoice-only line uses this height, both for the fit check and for advancing
            ' Y.
            sLineXML = GetReportXML("LineDetail", iLineHeight)
            sLineDebtorXML = GetReportXML("DebtorName", iLineDebtorHeight)
            lDebtorID = _typDebtorAccount.ID

            'Setup Transaction Settings
            If _bLinesContinued = False And _bHasPrintedParent = False Then
                sSQL = _sTransSQL.Replace("%DEBTOR_ID%", _typDebtorAccount.ID)
                sSQL = sSQL.Replace("%PERIOD%", _typConnection.dbcConnector.Str2SQL(_typPeriod.GLPeriod))
                sSQL = sSQL.Replace("%LangID%", _typConnection.chlHandler.Language.CurrentLanguageID)
                sSQL = sSQL.Replace("%IncludeChildDebtors%", 0)

                sSQL &= " WHERE HideOnStatement = 0 "
                ' Both parent and child queries drop rows with a zero outstanding balance,
                ' whatever _bHideZeroBalances says.
                sSQL &= " AND OS_Balance <> 0 "
                sSQL &= " ORDER BY Reference,DocType,RecDate "
                _dtsTransactions = _typConnection.dbcConnector.GetDataSet(sSQL)
                Select Case _typConnection.dbcConnector.DatasetIsEmpty(_dtsTransactions)
                    Case TrueFalseErrorType.True
                        _bHasPrintedParent = True
                    Case TrueFalseErrorType.False
                    Case LANTAVIA.Enums.TrueFalseErrorType.ErrorOccurred
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return ""
                End Select

            End If

            If _bHasPrintedParent = False Then


                If _typDebtorAccount.IsParent = YesNoType.Yes And _bLinesContinued = False And _bIncludeChildren Then
                    sealLines.Append(sLineDebtorXML)
                    sealLines.Replace("%DebtorName%", System.Web.HttpUtility.HtmlEncode(_typDebtorAccount.DebtorName))
                    sealLines.Replace("%DebtorNo%", System.Web.HttpUtility.HtmlEncode(_typDebtorAccount.DebtorNo))
                    sealLines.Replace("%LineY1%", intLineY1)
                    intLineY1 += iLineDebtorHeight
                    iSectionHeight += iLineDebtorHeight
                    iAvailable -= iLineDebtorHeight
                End If


                _bLinesContinued = False
                ' Like GetTransactionLines, the row counter is the field, so a page break leaves
                ' it on the first unprinted row.
                For _iLineCounter = _iLineCounter To _dtsTransactions.Tables(0).Rows.Count - 1
                    If iLineHeight > iAvailable Then   'this may need to check iHeight instead of iAvailable
                        _bMoreToCome = True
                        _bLinesContinued = True
                        Exit For
                    End If

                    sealLines.Append(GetLine_InvOnly(intLineY1, sLineXML))
                    intLineY1 += iLineHeight
                    iSectionHeight += iLineHeight
                    iAvailable -= iLineHeight

                Next
                If _bMoreToCome = False Then _bHasPrintedParent = True
            End If

            If _bMoreToCome = False Then
                If _typDebtorAccount.IsParent And _bIncludeChildren Then
                    For _iDebtorCounter = _iDebtorCounter To _typDebtorChildren.Length - 1


                        If _bLinesContinued = False Then
                            'setup transaction settings
                            _iLineCounter = 0
                            sSQL = _sTransSQL.Replace("%DEBTOR_ID%", _typDebtorChildren(_iDebtorCounter).ID)
                            sSQL = sSQL.Replace("%PERIOD%", _typConnection.dbcConnector.Str2SQL(_typPeriod.GLPeriod))
                            sSQL = sSQL.Replace("%LangID%", _typConnection.chlHandler.Language.CurrentLanguageID)
                            sSQL = sSQL.Replace("%IncludeChildDebtors%", 0)
                            sSQL &= " WHERE HideOnStatement = 0 "
                            sSQL &= " AND OS_Balance <> 0 "
                            sSQL &= " ORDER BY Reference,DocType,TxnDate "
                            _dtsTransactions = _typConnection.dbcConnector.GetDataSet(sSQL)
                            Select Case _typConnection.dbcConnector.DatasetIsEmpty(_dtsTransactions)
                                Case TrueFalseErrorType.True
                                Case TrueFalseErrorType.False
                                    ' A child starts on this page only if its heading and at least
                                    ' one line fit: with 20 left, a 12 heading and 10-unit lines,
                                    ' 20 < 22 breaks first.
                                    If iAvailable < iLineDebtorHeight + iLineHeight Then  'Do Page break Cater for break if Debtor Total Due will not fit on Available space. 
                                        _bMoreToCome = True
                                        _bLinesContinued = True
                                        Exit For
                                    End If
                                Case LANTAVIA.Enums.TrueFalseErrorType.ErrorOccurred
                                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                    Return ""
                            End Select

                        End If

                        If _bLinesContinued = True Or _dtsTransactions.Tables(0).Rows.Count > 0 Then
                            sealLines.Append(sLineDebtorXML)
                            sealLines.Replace("%DebtorName%", System.Web.HttpUtility.HtmlEncode(_typDebtorChildren(_iDebtorCounter).DebtorName))
                            sealLines.Replace("%DebtorNo%", System.Web.HttpUtility.HtmlEncode(_typDebtorChildren(_iDebtorCounter).DebtorNo))
                            sealLines.Replace("%LineY1%", intLineY1)
                            intLineY1 += iLineDebtorHeight
                            iSectionHeight += iLineDebtorHeight
                            iAvailable -= iLineDebtorHeight

                            ' Resumes a continued child from _iLineCounter, or from 0 for a newly
                            ' queried child.
                            For _iLineCounter = _iLineCounter To _dtsTransactions.Tables(0).Rows.Count - 1
                                If iLineHeight > iAvailable Then   'this may need to check iHeight instead of iAvailable
                                    _bMoreToCome = True
                                    _bLinesContinued = True
                                    Exit For
                                End If
                                sealLines.Append(GetLine_InvOnly(intLineY1, sLineXML))
                                intLineY1 += iLineHeight
                                iSectionHeight += iLineHeight
                                iAvailable -= iLineHeight

                            Next

                            If _bMoreToCome = True Then
                                Exit For
                            End If
                        End If

                        If _bMoreToCome = False Then
                            _bLinesContinued = False
                        End If
                    Next

                End If

            End If

            GetLines_InvOnly = sealLines.ToString

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Fills one invoice-only line from the current row at Y iHeight. The document amount appears
    ''' only on rows with PaymentReferenceID 0, and any payment amount is shown negated. Returns an
    ''' empty string after an error.
    ''' </summary>
    Private Function GetLine_InvOnly(ByVal iHeight As Integer, ByVal sLineXML As String) As String
        GetLine_InvOnly = ""
        Dim lineStringBuilder As New Text.StringBuilder
        Dim drTxn As DataRow
        Try
            drTxn = _dtsTransactions.Tables(0).Rows(_iLineCounter)
            lineStringBuilder.Append(sLineXML)

            lineStringBuilder.Replace("%RecDate%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(drTxn.Item("RecDate"), "DATE_Short")))
            lineStringBuilder.Replace("%RecDate_DDMMYY%", System.Web.HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(drTxn.Item("RecDate"), "DATE_DDMMYY")))
            lineStringBuilder.Replace("%TransType%", System.Web.HttpUtility.HtmlEncode(drTxn.Item("TransType").ToString))

            lineStringBuilder.Replace("%Reference%", System.Web.HttpUtility.HtmlEncode(drTxn.Item("Reference").ToString))

            ' Payment rows leave %TxnAmount% blank, so each document amount is shown once.
            If drTxn.Item("PaymentReferenceID") = 0 Then
                lineStringBuilder.Replace("%TxnAmount%", _typConnection.mlpProcessor.FormatNumber(drTxn.Item("TxnAmount"), "Currency"))
            Else
                lineStringBuilder.Replace("%TxnAmount%", "")
            End If


            If Not IsDBNull(drTxn.Item("PaymentAmount")) Then
                ' PaymentAmount is negated for display, so -120 prints 120.00. A NULL leaves the
                ' column blank.
                lineStringBuilder.Replace("%PaymentAmount%", _typConnection.mlpProcessor.FormatNumber(-drTxn.Item("PaymentAmount"), "Currency"))
            Else
                lineStringBuilder.Replace("%PaymentAmount%", "")
            End If

            If IsDBNull(drTxn.Item("OS_BALANCE")) Then
                lineStringBuilder.Replace("%OS_BALANCE%", " ")
            Else
                lineStringBuilder.Replace("%OS_BALANCE%", _typConnection.mlpProcessor.FormatNumber(drTxn.Item("OS_BALANCE"), "Currency"))
            End If
            ' %LineY1% is filled last. Placeholders have no overlap with row values unless a value
            ' itself contains the token.
            lineStringBuilder.Replace("%LineY1%", iHeight)
            drTxn = Nothing
            Return lineStringBuilder.ToString
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Shared transaction SQL template with %DEBTOR_ID%, %PERIOD%, %LangID% and
    ''' %IncludeChildDebtors% tokens. InitialiseFormats loads it once, or per instance when debtor
    ''' statement types are in use.
    ''' </summary>
    Private Shared _sTransSQL As String = ""
    ''' <summary>
    ''' Returns a section's template XML (TextField4) from the shared cache and sets its height
    ''' (NumField1) and page height (NumField2) ByRef. For an unknown section it returns "" and
    ''' leaves both heights unchanged, so callers keep their own starting values, usually 0.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, Optional ByRef iPageHeight As Integer = 0) As String
        Try
            Dim typFormat As cls_Param
            GetReportXML = ""

            If _hstFormats.Item(sReportName) IsNot Nothing Then
                typFormat = _hstFormats.Item(sReportName)
                GetReportXML = typFormat.TextField4   'xml
                iSectionHeight = typFormat.NumField1
                iPageHeight = typFormat.NumField2
            End If

            Return GetReportXML
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Marks the instance disposed through Dispose(True), then releases the transaction dataset and
    ''' view. The Shared caches are left as they are.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)

        If Not _dtsTransactions Is Nothing Then _dtsTransactions.Dispose()
        If Not _dtvTransactions Is Nothing Then _dtvTransactions.Dispose()

    End Sub
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
        End If
        disposedValue = True
    End Sub
    Private disposedValue As Boolean
    ''' <summary>
    ''' Progress argument for StatementProcesed: debtors finished so far (1-based) and the total in
    ''' the batch.
    ''' </summary>
    Public Class StatementProcessArg
        Inherits System.EventArgs
        Private _iNumProcessed As Integer
        Public ReadOnly Property NumProcessed() As Integer
            Get
                Return _iNumProcessed
            End Get
        End Property
        Private _iTotalRecords As Integer
        Public ReadOnly Property TotalRecords() As Integer
            Get
                Return _iTotalRecords
            End Get
        End Property
        Public Sub New(ByVal iNumProcessed As Integer, ByVal iTotalRecords As Integer)
            _iNumProcessed = iNumProcessed
            _iTotalRecords = iTotalRecords
        End Sub

    End Class
    ''' <summary>
    ''' Argument for FinishedGenerate carrying one print job: the page markup, the printer settings
    ''' given to the batch, and the shared image table.
    ''' </summary>
    Public Class StatementPrintProcessedArg
        Inherits System.EventArgs
        Private _sPages As String()
        Public ReadOnly Property Pages() As String()
            Get
                Return _sPages
            End Get
        End Property
        Private _pstPrinter As System.Drawing.Printing.PrinterSettings
        ''' <summary>
        ''' Typed as Object although the value is always the PrinterSettings passed in, so handlers
        ''' need to cast it.
        ''' </summary>
        Public ReadOnly Property PrinterSettings() As Object
            Get
                Return _pstPrinter
            End Get
        End Property
        Private _hstImages As Hashtable
        Public ReadOnly Property Images() As Hashtable
            Get
                Return _hstImages
            End Get
        End Property
        Public Sub New(ByVal sPages() As String, ByVal pstPrinter As System.Drawing.Printing.PrinterSettings, ByVal hstImages As Hashtable)
            _sPages = sPages
            _pstPrinter = pstPrinter
            _hstImages = hstImages
        End Sub

    End Class

End Class
