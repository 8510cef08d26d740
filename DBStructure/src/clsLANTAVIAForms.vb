' Prints a configured business document, either through a dedicated template print class or
' through a stored DevExpress XtraReport form whose SQL is rebuilt from the caller's criteria. The
' constructors call InitialiseClass, which resolves the report item, format and output destination
' from configuration. Print then calls ValidateClass, which can raise a reprint-authority prompt.
' For each entry in CopyControl, Print runs the configured overrides and then
' PrintLANTAVIAFormsReport, which builds and binds the query, renders the document, chains any
' next report through a nested instance, merges the copies into ReportObject and sends the result
' to preview, printer, file or stream. Once a MELNEREX run succeeds, PostProcess marks the source
' records as printed. Across calls the instance shares state: _typReportFormat holds the form ID,
' _typForm holds the loaded form, and _bAlreadyInterrogatedData caches the data check between
' copies.
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.IO
Imports System.Text

Imports Microsoft.VisualBasic
Imports DevExpress
Imports DevExpress.DataAccess.Sql
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.Security

Imports LANTAVIA.Interfaces
Imports LANTAVIA.Interfaces.Enums
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Imports Print_Preview
Imports CommonLibrary

Partial Public Class clsLANTAVIAForms
    Implements IDisposable

#Region "Constructors"
    ''' <summary>
    ''' Leaves ReportItem as None, so Print returns False until SetReportFormat or the ReportItem
    ''' property supplies an item.
    ''' </summary>
    Public Sub New(typConnection As IConnectionVars)
        Try
            _typConnection = typConnection
            InitialiseClass(enumLANTAVIAFormsReportItem.None)
        Catch ex As Exception
            ' A constructor failure goes to the connection's handler and is not rethrown, so the
            ' caller still receives an instance, possibly only partly set up.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Only the item is given; InitialiseClass reads both the format and the destination from
    ''' configuration.
    ''' </summary>
    Public Sub New(typConnection As IConnectionVars, eReportItem As enumLANTAVIAFormsReportItem)
        Try
            _typConnection = typConnection
            InitialiseClass(eReportItem)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The icon is set before InitialiseClass so that the fallback to the application form's icon
    ''' applies only when icoFormIcon is Nothing.
    ''' </summary>
    Public Sub New(typConnection As IConnectionVars, icoFormIcon As Icon, eReportItem As enumLANTAVIAFormsReportItem)
        Try
            _typConnection = typConnection
            PreviewFormIcon = icoFormIcon
            InitialiseClass(eReportItem)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The icon and destination are given; the format still comes from configuration, because
    ''' InitialiseClass receives None for it.
    ''' </summary>
    Public Sub New(typConnection As IConnectionVars, icoFormIcon As Icon, eReportItem As enumLANTAVIAFormsReportItem, eDestination As enumLANTAVIAFormsOutputDestination)
        Try
            _typConnection = typConnection
            PreviewFormIcon = icoFormIcon
            InitialiseClass(eReportItem, eDestination)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the icon-less overloads, except that a destination other than None skips the
    ''' configured destination and the user printer preference lookup.
    ''' </summary>
    Public Sub New(typConnection As IConnectionVars, eReportItem As enumLANTAVIAFormsReportItem, eDestination As enumLANTAVIAFormsOutputDestination)
        Try
            _typConnection = typConnection
            InitialiseClass(eReportItem, eDestination)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' AppendNextReport uses this overload to build the chained report, passing the current form's
    ''' NextFormID as lPrintFormID.
    ''' </summary>
    Public Sub New(typConnection As IConnectionVars, eReportItem As enumLANTAVIAFormsReportItem, eDestination As enumLANTAVIAFormsOutputDestination, lPrintFormID As Long)
        Try
            _typConnection = typConnection
            Dim eLoadFormat As enumLANTAVIAFormsReportFormat = enumLANTAVIAFormsReportFormat.None
            ' A print form ID above zero loads that MELNEREX form directly. Zero or less leaves the
            ' format to configuration.
            If lPrintFormID > 0 Then eLoadFormat = enumLANTAVIAFormsReportFormat.MELNEREXForm
            InitialiseClass(eReportItem, eDestination, eLoadFormat, lPrintFormID)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' An eFormat of None still falls back to the configured format inside InitialiseClass, so this
    ''' overload only differs when a real format is passed.
    ''' </summary>
    Public Sub New(typConnection As IConnectionVars, icoFormIcon As Icon, eReportItem As enumLANTAVIAFormsReportItem, eDestination As enumLANTAVIAFormsOutputDestination, eFormat As enumLANTAVIAFormsReportFormat)
        Try
            _typConnection = typConnection
            PreviewFormIcon = icoFormIcon
            InitialiseClass(eReportItem, eDestination, eFormat)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Public Interfaces"
    ''' <summary>
    ''' Keys are either filter column names or LANTAVIA_-prefixed report parameters. Values can be
    ''' Long, Integer, Double, Decimal, String, List(Of Long), List(Of String) or Dictionary(Of
    ''' Long, String), and each builder below handles these types in its own way. Print passes a
    ''' DeepClone of this table to each copy.
    ''' </summary>
    Public Property Criteria As Hashtable = New Hashtable

    Public Property ReportItem As enumLANTAVIAFormsReportItem = enumLANTAVIAFormsReportItem.None
    Public Property ReportFormat As enumLANTAVIAFormsReportFormat = enumLANTAVIAFormsReportFormat.None
    Public Property ReportDestination As enumLANTAVIAFormsOutputDestination = enumLANTAVIAFormsOutputDestination.None
    ''' <summary>
    ''' When set, the Printer destination takes copies, page range and collation from it and shows
    ''' no dialog. When Nothing, a print dialog asks. A saved user printer preference can also fill
    ''' it during initialisation.
    ''' </summary>
    Public Property PrinterSettings As PrinterSettings
    ''' <summary>
    ''' Filled on the first copy by GetPrintingOption for debtor documents when still Nothing, then
    ''' reused for every later copy. UsePrintingOptions applies it to the email and export defaults
    ''' of the preview.
    ''' </summary>
    Public Property PrintingOptions As Print_Preview.PrintingOptions
    ''' <summary>
    ''' For the SaveToPDF, SaveToHTML and SaveToImageFormat destinations, a non-blank filename wins;
    ''' otherwise the export is written to ReportStream. ValidateClass requires one of the two for
    ''' PDF and image output.
    ''' </summary>
    Public Property ReportFilename As String = String.Empty
    Public Property ReportStream As MemoryStream
    Public Property PreviewFormIcon As Icon

    ''' <summary>
    ''' Only checked when the report runs generated SQL. If the top-1 data check finds no rows, the
    ''' copy returns False and nothing is output.
    ''' </summary>
    Public Property MustHaveData As Boolean = False
    ''' <summary>
    ''' Each entry produces one rendering of the form with its own header and watermark. Entry order
    ''' matters: index 0 and the last index decide when the preview tool is built, when pages are
    ''' merged and when the export happens.
    ''' </summary>
    Public Property CopyControl As List(Of CopyDetail)
    ''' <summary>
    ''' Literal text substitutions applied to the generated SQL before the LANTAVIA_ parameter
    ''' rewriting.
    ''' </summary>
    Public Property Replacements As List(Of cls_MELNEREX_Replacement) = New List(Of cls_MELNEREX_Replacement)
    ''' <summary>
    ''' When set, the report is bound to a copy of this view's table plus Print Info and Company
    ''' Info tables. No generated SQL runs, so the data check and MustHaveData are skipped.
    ''' </summary>
    Public Property OverrideDataSource As DataView

    ''' <summary>
    ''' Reads 0 until a format row object exists; GetConfiguredReportFormat creates one even when no
    ''' configured row is found.
    ''' </summary>
    Public Property PrintFormID As Long
        Get
            If _typReportFormat IsNot Nothing Then Return _typReportFormat.MELNEREXFormID
            Return 0
        End Get
        Set(value As Long)
            ' Values of zero or less are ignored. A positive value forces MELNEREXForm, loading the
            ' configured format row first when none exists.
            If value > 0 Then
                ' The call is made for its side effect of loading _typReportFormat; the format it
                ' returns is discarded, because the next line forces MELNEREXForm anyway.
                If _typReportFormat Is Nothing Then GetConfiguredReportFormat(ReportItem)
                ReportFormat = enumLANTAVIAFormsReportFormat.MELNEREXForm
                _typReportFormat.MELNEREXFormID = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the first copy's report, into which later copies' pages are merged; exports read from
    ''' it. The private setter is used only by ConcatToPreviousReport and AppendNextReport.
    ''' </summary>
    Public Property ReportObject As XtraReport
        Get
            Return _XtraReport
        End Get
        Private Set(value As XtraReport)
            _XtraReport = value
        End Set
    End Property

    ''' <summary>
    ''' Seeds the print dialog. It is then overwritten by PrinterSettings.Copies, by a
    ''' NumberOfCopiesForPrinter column in the query result, and reset to 1 after each StartPrint.
    ''' The Integer property wraps a Long field.
    ''' </summary>
    Public Property CopiesForPrinter As Integer
        Get
            Return _lNumberOfCopiesForPrinter
        End Get
        Set(value As Integer)
            _lNumberOfCopiesForPrinter = value
        End Set
    End Property

    ''' <summary>
    ''' Like CopiesForPrinter, it is reset to True after each print job starts, so the setting
    ''' applies to one job only.
    ''' </summary>
    Public Property CollateCopies As Boolean
        Get
            Return _bCollateCopies
        End Get
        Set(value As Boolean)
            _bCollateCopies = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces the copy list with the given number of empty copies. With 0 the list is empty, and
    ''' Print then returns False for a MELNEREX form without output.
    ''' </summary>
    Public Property QuickCopyControl As Integer
        Get
            If CopyControl Is Nothing Then Return 0
            Return CopyControl.Count
        End Get
        Set(value As Integer)
            If CopyControl Is Nothing Then CopyControl = New List(Of CopyDetail)
            CopyControl.Clear()
            ' A negative value also adds nothing, because the loop body runs only while i is at
            ' most value.
            For i As Integer = 1 To value
                Dim tmpCopyItem As New CopyDetail
                CopyControl.Add(tmpCopyItem)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Every copy gets the same header text and no watermark of its own, so SetWatermarkDefaults
    ''' falls back to the default watermark text.
    ''' </summary>
    Public Property QuickCopyControl(SameHeaderText As String) As Integer
        Get
            If CopyControl Is Nothing Then Return 0
            Return CopyControl.Count
        End Get
        Set(value As Integer)
            If CopyControl Is Nothing Then CopyControl = New List(Of CopyDetail)
            CopyControl.Clear()
            For i As Integer = 1 To value
                Dim tmpCopyItem As New CopyDetail
                tmpCopyItem.CopyHeader = SameHeaderText
                CopyControl.Add(tmpCopyItem)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Each copy is a MemberwiseClone of Detail, so editing one copy later does not change the
    ''' others. Detail must not be Nothing when value is above zero.
    ''' </summary>
    Public Property QuickCopyControl(Detail As CopyDetail) As Integer
        Get
            If CopyControl Is Nothing Then Return 0
            Return CopyControl.Count
        End Get
        Set(value As Integer)
            If CopyControl Is Nothing Then CopyControl = New List(Of CopyDetail)
            CopyControl.Clear()
            For i As Integer = 1 To value
                CopyControl.Add(Detail.Clone)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Passed to clsCommonFunctions.GetImagingFormat to choose the image format for
    ''' SaveToImageFormat.
    ''' </summary>
    Public Property ImageFormatID As Long
        Get
            Return _lImageFormatID
        End Get
        Set(value As Long)
            _lImageFormatID = value
        End Set
    End Property

    ''' <summary>
    ''' The array is stored exactly as given and read only by the PrintXML path. ValidateClass
    ''' throws for PrintXML when it was never set.
    ''' </summary>
    Public Sub SetLegacyArguments(ParamArray anyArgs() As Object)
        Try
            _LegacyArguments = anyArgs
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Re-reads configuration for the new item, which also reloads _typReportFormat and the
    ''' next-report settings. The destination is not re-read.
    ''' </summary>
    Public Sub SetReportFormat(eReportItem As enumLANTAVIAFormsReportItem)
        Try
            ReportItem = eReportItem
            ReportFormat = GetConfiguredReportFormat(eReportItem)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when validation fails, when any copy fails, or when the format is neither
    ''' PrintXML nor MELNEREXForm, because bResult is then never set.
    ''' </summary>
    Public Function Print() As Boolean
        Dim bResult As Boolean = False
        Try
            If Not ValidateClass(True) Then Return bResult

            ConfirmReportOutputDestination()

            Select Case ReportFormat
                Case enumLANTAVIAFormsReportFormat.PrintXML
                    bResult = PrintXMLFormats(_LegacyArguments)

                Case enumLANTAVIAFormsReportFormat.MELNEREXForm
                    For Each typCopyDetail As CopyDetail In CopyControl
                        ' Each copy gets its own clone because ProcessConfiguredOverrides may
                        ' remove IDs or set the table to Nothing. For example, with ID = {1,2,3}
                        ' and an override matching 2, the override form prints {2}, and this
                        ' copy's table is left with {1,3} for the main form.
                        Dim hstPrintCriteria As Hashtable = DeepClone(Criteria)
                        ProcessConfiguredOverrides(typCopyDetail, hstPrintCriteria)
                        bResult = PrintLANTAVIAFormsReport(hstPrintCriteria, typCopyDetail, Replacements)
                        ' The first failing copy stops the remaining copies and also prevents
                        ' PostProcess, so no printed flags are written.
                        If Not bResult Then Exit For
                    Next

                    ' PostProcess runs once after all copies, so a run with three copies updates
                    ' the printed flags once.
                    If bResult Then PostProcess()
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' The report item printed by its own (HTML template) print class, with the caller's legacy
    ''' arguments: the document ID first, then a PrinterSettings to print straight away, or an
    ''' output folder and file name for a PDF. Report items that have no such class print
    ''' nothing and report it.
    ''' </summary>
    Private Function PrintXMLFormats(ByVal oArguments() As Object) As Boolean
        Dim bResult As Boolean = False
        Try
            ' The first argument must convert to Long. A missing or non-numeric first argument
            ' throws, the handler reports it, and False is returned.
            Dim lDocumentID As Long = CLng(oArguments(0))
            Select Case ReportItem
                Case enumLANTAVIAFormsReportItem.rptTMSConsignmentQuote
                    bResult = clsCNQuotePrinting.Print(lDocumentID, _typConnection)
                Case enumLANTAVIAFormsReportItem.Consignment
                    ' Argument count chooses the path. Two arguments whose second is not a
                    ' PrinterSettings, one argument, or more than three fall to the branches
                    ' shown; any case that is neither three-plus nor a two-argument
                    ' PrinterSettings call goes to the interactive PrintConsignment.
                    If oArguments.Length >= 3 Then
                        bResult = clsConsignmentPrintWeb.PrintConsignmentToPDF(lDocumentID, CStr(oArguments(1)), CStr(oArguments(2)), _typConnection)
                    ElseIf oArguments.Length = 2 AndAlso TypeOf oArguments(1) Is PrinterSettings Then
                        bResult = clsConsignmentPrintWeb.PrintConsignmentToPrinter(lDocumentID, DirectCast(oArguments(1), PrinterSettings), _typConnection)
                    Else
                        bResult = clsConsignmentPrintWeb.PrintConsignment(lDocumentID, _typConnection)
                    End If
                Case Else
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "No form is set up for " & ReportItem.ToString & ".", MsgBoxStyle.Exclamation)
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    Public Function Print(ParamArray anyArgs() As Object) As Boolean
        Dim bResult As Boolean = False

        Try
            ' The arguments are stored first because ValidateClass throws for PrintXML when
            ' _LegacyArguments is Nothing.
            SetLegacyArguments(anyArgs)
            bResult = Print()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function
#End Region

#Region "IDisposable Support"
    Private _bDisposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Disposes the connection this instance holds, which InitialiseClass replaced with the
        ' result of CloneConnection, together with the form, the common helper and the current
        ' report.
        If Not Me._bDisposedValue Then
            If disposing Then
                If _typForm IsNot Nothing Then _typForm.Dispose(_typConnection, False)
                If _typConnection IsNot Nothing Then _typConnection.Dispose()
                If _typCommon IsNot Nothing Then _typCommon.Dispose()
                If _XtraReport IsNot Nothing Then _XtraReport.Dispose()
            End If
        End If
        ' The flag is set whether or not disposing is True, so a second Dispose call does nothing.
        Me._bDisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Private Properties/Variables"

    ''' <summary>
    ''' Data-access objects created in InitialiseClass and used to load format rows and MELNEREX
    ''' forms by ID.
    ''' </summary>
    Private _dbReportFormat As clsFormsReportFormat
    Private _dbMELNEREXForm As clsMELNEREX_Form

    ''' <summary>
    ''' The form loaded for the copy being printed. It is replaced on each call to
    ''' PrintLANTAVIAFormsReport and disposed in that method's Finally block or when a preview
    ''' window closes.
    ''' </summary>
    Private _typForm As cls_MELNEREX_Form
    ''' <summary>
    ''' The active format row. Its MELNEREXFormID decides which form PrintLANTAVIAFormsReport loads,
    ''' and ProcessConfiguredOverrides swaps it temporarily.
    ''' </summary>
    Private _typReportFormat As cls_FormsReportFormat
    Private _bDirectToPrinter As Boolean = False
    Private _typConnection As IConnectionVars
    Private _typCommon As clsMELNEREX_Common
    Private _LegacyArguments() As Object

    ''' <summary>
    ''' ValidateClass resets it on every Print. It is set once a data check finds rows, so later
    ''' copies and the main print after an override skip the query.
    ''' </summary>
    Private _bAlreadyInterrogatedData As Boolean = False
    ''' <summary>
    ''' Copy count, collation and page range for the next printer job. PrintingSystem_StartPrint
    ''' applies them and then resets the count to 1 and collation to True.
    ''' </summary>
    Private _lNumberOfCopiesForPrinter As Long = 1
    Private _bCollateCopies As Boolean = True
    ''' <summary>
    ''' Filled only from PrinterSettings, and applied only when both bounds are above zero.
    ''' </summary>
    Private _lPrintRangeFrom As Long = 0
    Private _lPrintRangeTo As Long = 0

    ''' <summary>
    ''' The parameter ID, not the enum value, of a report item appended after this one, taken from
    ''' NumField4 of the item's parameter row. Zero or less means no appended item.
    ''' </summary>
    Private _lNextReportItemID As Long
    Private _bNextReportMustHaveData As Boolean = False

    ''' <summary>
    ''' Starts as an empty report until the first copy replaces it through ReportObject.
    ''' </summary>
    Private _XtraReport As XtraReport = New XtraReport

    Private _lImageFormatID As Long
    ''' <summary>
    ''' Multilingual watermark text used for any copy that has no watermark of its own.
    ''' </summary>
    Private Property DefaultWatermarkText As String

    Private _MELNEREX_LANTAVIAParamNamePrefix As String = "LANTAVIA_" 'MELNEREX parameters will start with this (the Prefix does not include the @ symbol though)

    ''' <summary>
    ''' Set once in InitialiseClass; when True and no PrintingOptions exist, UsePrintingOptions
    ''' installs the cloud email settings and command handler.
    ''' </summary>
    Private _bCloudEmail As Boolean = False
    Private _lEmailAndExportTypeID As Long = 0

    ''' <summary>
    ''' Shared, so the reprint-authority preference is read once per process and every instance uses
    ''' that value afterwards.
    ''' </summary>
    Private Shared _ynUseReprintAuthority As YesNoType = YesNoType.NotSet
#End Region

#Region "Private Functions"

    Private _sHashTableElementFieldNameFound As String = ""

    ''' <summary>
    ''' The helper objects and the cloud email check are created with the connection as passed. Only
    ''' after that is _typConnection replaced by the result of CloneConnection, and every later call
    ''' on this instance uses that replacement.
    ''' </summary>
    Private Function InitialiseClass(eReportItem As enumLANTAVIAFormsReportItem, Optional eDestination As enumLANTAVIAFormsOutputDestination = enumLANTAVIAFormsOutputDestination.None, Optional eFormat As enumLANTAVIAFormsReportFormat = enumLANTAVIAFormsReportFormat.None, Optional lPrintFormID As Long = 0) As Boolean
        Try
            _dbReportFormat = New clsFormsReportFormat(_typConnection)
            _dbMELNEREXForm = New clsMELNEREX_Form(_typConnection)
            _typCommon = New clsMELNEREX_Common(_typConnection)
            DefaultWatermarkText = _typConnection.chlHandler.GetMLMessage("WatermarkText")
            _bCloudEmail = Cloud_Email()
            _typConnection = clsCommonFunctions.CloneConnection(_typConnection)

            ReportItem = eReportItem
            ReportDestination = eDestination

            ' An explicit format wins over the configured one, but a print form ID above zero
            ' always forces MELNEREXForm with that form.
            If eFormat = enumLANTAVIAFormsReportFormat.None Then
                ' Besides returning the format, this call loads _typReportFormat and the
                ' next-report settings used by AppendNextReport.
                ReportFormat = GetConfiguredReportFormat(ReportItem)
            Else
                ReportFormat = eFormat
            End If

            If lPrintFormID > 0 Then
                ' Called again so that _typReportFormat exists before its form ID is overwritten,
                ' even when an explicit format skipped the first call.
                GetConfiguredReportFormat(ReportItem)
                ReportFormat = enumLANTAVIAFormsReportFormat.MELNEREXForm
                _typReportFormat.MELNEREXFormID = lPrintFormID
            End If

            ' The configured destination and user printer preference apply only when the caller
            ' passed None.
            If ReportDestination = enumLANTAVIAFormsOutputDestination.None Then
                ReportDestination = GetConfiguredReportDestination(ReportItem)
            End If

            ' Falls back to the icon of the application's main form, or Nothing when the
            ' application object is not a Form.
            If PreviewFormIcon Is Nothing Then PreviewFormIcon = GetLANTAVIAFrmIcon()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Returns True even when a step failed and the handler reported it.
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing when the handler's ApplicationObject is not a Form, so preview windows then
    ''' keep their default icon.
    ''' </summary>
    Private Function GetLANTAVIAFrmIcon() As Icon
        Dim icoResult As Icon = Nothing
        Try
            If TypeOf _typConnection.chlHandler.ApplicationObject Is Form Then
                icoResult = CType(_typConnection.chlHandler.ApplicationObject, Form).Icon
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return icoResult
    End Function

    ''' <summary>
    ''' The format is resolved in two stages: the item parameter row, then either the format row or
    ''' a fallback search of MELNEREX_Form rows.
    ''' </summary>
    Private Function GetConfiguredReportFormat(eReportItem As enumLANTAVIAFormsReportItem) As enumLANTAVIAFormsReportFormat
        Dim eResult As enumLANTAVIAFormsReportFormat = enumLANTAVIAFormsReportFormat.None
        Try
            Dim typParam As cls_Param
            Dim sSQL As String = ""

            ' Finds the LANTAVIA_FORMS_REPORT_ITEM row whose NumField1 equals the enum's numeric
            ' value. That row's ID is the ReportItemID key used by the format and form tables.
            typParam = _typConnection.prmParameters.GetParamClass("LANTAVIA_FORMS_REPORT_ITEM", SearchParam_SortByTypes.NumField1, CStr(eReportItem))
            ' Only active format rows are considered; the check below treats an ID of 0 as no row.
            _typReportFormat = _dbReportFormat.GetFormsReportFormat(" WHERE Active = 1 AND [ReportItemID] = " & typParam.ID)

            ' When there is no active format row and FlagField1 = 1, the first active MELNEREX_Form for
            ' the item is used. Forms whose type matches the LANTAVIA_FORMS_TYPE entry looked up below
            ' sort after all others, then the lowest ID wins. Without such a form, PrintXML is
            ' used.
            If _typReportFormat.ID = 0 Then
                If typParam.FlagField1 = 1 Then
                    sSQL = " SELECT TOP 1 ID FROM ("
                    sSQL &= "SELECT ID, CASE WHEN TypeID = " & clsParamVar.GetID(_typConnection, "LANTAVIA_FORMS_TYPE", 10, ReturnTypes.NumField1, False) & " THEN 1 "
                    sSQL &= "ELSE 0 END AS IsDefaultType "
                    sSQL &= "FROM MELNEREX_Form WHERE Active=1 AND ReportItemID = " & typParam.ID
                    ' For example, with active forms ID 5 of the matching type and ID 7 of another
                    ' type, IsDefaultType is 1 and 0, and ascending order picks ID 7.
                    sSQL &= ") AS Lines ORDER BY IsDefaultType, ID"

                    Dim dsData As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)
                    ' On a query error or an empty result, eResult stays None and the line below
                    ' turns it into PrintXML.
                    Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsData)
                        Case TrueFalseErrorType.Error
                            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Case TrueFalseErrorType.False
                            eResult = enumLANTAVIAFormsReportFormat.MELNEREXForm
                            ' The found form ID is stored on the format row object so that
                            ' PrintLANTAVIAFormsReport loads it later.
                            _typReportFormat.MELNEREXFormID = CLng(dsData.Tables(0).Rows(0)("ID"))
                    End Select
                End If

                If eResult = enumLANTAVIAFormsReportFormat.None Then eResult = enumLANTAVIAFormsReportFormat.PrintXML
            Else
                ' With a format row, the format enum is read from the NumField1 of the
                ' LANTAVIA_FORMS_REPORT_FORMAT parameter that UseReportFormatID points to.
                eResult = CType(clsParamVar.GetEnum(_typConnection, "LANTAVIA_FORMS_REPORT_FORMAT", _typReportFormat.UseReportFormatID, ReturnTypes.NumField1, False), enumLANTAVIAFormsReportFormat)
            End If

            ' FlagField5 = 1 on the item's parameter row makes the appended report require data,
            ' unless a form-level NextFormID later overrides this.
            _lNextReportItemID = CLng(typParam.NumField4)
            _bNextReportMustHaveData = typParam.FlagField5 = 1

            ' The self-reference guard clears the next item and throws. eResult was already set,
            ' so the format found above is still returned after the handler reports the error.
            If _lNextReportItemID = typParam.ID And _lNextReportItemID > 0 Then
                _lNextReportItemID = 0
                Throw New Exception("The next report item cannot be the same as this report item")
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eResult
    End Function

    ''' <summary>
    ''' Resolves the destination from the format row, then lets a saved user printer preference
    ''' replace it.
    ''' </summary>
    Private Function GetConfiguredReportDestination(eReportItem As enumLANTAVIAFormsReportItem) As enumLANTAVIAFormsOutputDestination
        Dim eResult As enumLANTAVIAFormsOutputDestination = enumLANTAVIAFormsOutputDestination.None
        Try
            Dim lReportItemID As Long = clsParamVar.GetID(_typConnection, "LANTAVIA_FORMS_REPORT_ITEM", CInt(eReportItem), ReturnTypes.NumField1, False)

            ' Loads a row only when none was loaded; unlike GetConfiguredReportFormat, this query
            ' has no Active filter.
            If _typReportFormat Is Nothing Then
                _typReportFormat = _dbReportFormat.GetFormsReportFormat(" WHERE [ReportItemID] = " & lReportItemID)
            End If

            ' Without a format row the destination defaults to Preview.
            If _typReportFormat.ID = 0 Then
                eResult = enumLANTAVIAFormsOutputDestination.Preview
            Else
                eResult = CType(clsParamVar.GetEnum(_typConnection, "LANTAVIA_FORMS_REPORT_DESTINATION", _typReportFormat.DefaultOutputTypeID, ReturnTypes.NumField1, False), enumLANTAVIAFormsOutputDestination)
            End If

            ' A saved preference with an ID above zero replaces the destination. A non-empty
            ' printer name becomes PrinterSettings, so the Printer path then skips the print
            ' dialog.
            Dim typPreference As cls_UserPrinterPreferences = clsUserPrinterPreferences.GetPrinterPreference(lReportItemID, _typConnection)
            If typPreference.ID > 0 Then
                eResult = typPreference.Destination
                If typPreference.PrinterName <> "" Then
                    Dim prnSettings As New System.Drawing.Printing.PrinterSettings
                    prnSettings.PrinterName = typPreference.PrinterName
                    PrinterSettings = prnSettings
                End If
            End If
            typPreference = Nothing

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eResult
    End Function

    ''' <summary>
    ''' True only when the CLOUD_EMAIL default value under EMAIL_TEMPLATE equals the Yes value. Any
    ''' error gives False.
    ''' </summary>
    Private Function Cloud_Email() As Boolean
        Try
            Dim typDefaultValue As New clsDefaultValueVar(_typConnection, "EMAIL_TEMPLATE")
            If typDefaultValue.GetValue_DefaultValue("CLOUD_EMAIL") = clsYesNoVar.Yes(_typConnection) Then
                Return True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns False for a missing item or format, a missing file or stream for PDF or image
    ''' output, or a refused reprint. Destination count problems throw and are reported.
    ''' </summary>
    Private Function ValidateClass(bSilent As Boolean) As Boolean
        Dim bResult As Boolean = True
        Try
            ' Reset here so that each Print call re-checks data instead of reusing a previous
            ' run's result.
            _bAlreadyInterrogatedData = False

            Select Case ReportItem
                Case enumLANTAVIAFormsReportItem.None
                    bResult = False
            End Select

            Select Case ReportFormat
                Case enumLANTAVIAFormsReportFormat.None
                    bResult = False
                Case enumLANTAVIAFormsReportFormat.MELNEREXForm
                    ' With no copy list, a MELNEREX form prints a single copy with no header or
                    ' watermark text.
                    If CopyControl Is Nothing Then
                        Dim typCopyDetail As New CopyDetail
                        CopyControl = New List(Of CopyDetail)
                        CopyControl.Add(typCopyDetail)
                    End If
                Case enumLANTAVIAFormsReportFormat.PrintXML
                    If _LegacyArguments Is Nothing Then
                        Throw New Exception("No Arguments have been specified for " & ReportItem.ToString)
                    End If
            End Select

            Dim iDestinationCount As Integer
            Dim eDestination As enumLANTAVIAFormsOutputDestination

            If bResult And Not ReportDestination = enumLANTAVIAFormsOutputDestination.SaveToHTML Then
                ' Only the low four bits, masked with 15, count as output choices; higher bits
                ' such as AppendedReport combine with them. For example, a masked value of 6 has
                ' two bits set and is rejected, while 4 has one and passes. SaveToHTML skips the
                ' count.
                iDestinationCount = clsCommonFunctions.BitCountSparse(ReportDestination And 15)
                If iDestinationCount = 0 Then
                    Throw New Exception("A ReportDestination must be specified")
                End If
                If iDestinationCount > 1 Then
                    eDestination = CType(ReportDestination And 15, enumLANTAVIAFormsOutputDestination)
                    Throw New Exception("Only one ReportDestination may be specified, currently set to " & eDestination.ToString)
                End If
            End If

            ' Appended reports are exempt, because they inherit the filename but never export
            ' themselves; the parent report exports the combined pages.
            If (ReportDestination And enumLANTAVIAFormsOutputDestination.AppendedReport) = 0 Then
                eDestination = CType(ReportDestination And 15, enumLANTAVIAFormsOutputDestination)
                If eDestination = enumLANTAVIAFormsOutputDestination.SaveToPDF OrElse eDestination = enumLANTAVIAFormsOutputDestination.SaveToImageFormat Then
                    If bResult AndAlso ReportFilename.Trim.Length = 0 AndAlso ReportStream Is Nothing Then
                        bResult = False
                        If Not bSilent Then
                            Throw New Exception("A ReportFileName or ReportStream is required when SaveToPDF or SavetoImageFormat is specified")
                        End If
                    End If
                End If
            End If

            ' The reprint check comes last and only when everything else passed, because it can
            ' show dialogs and write audit rows.
            If bResult AndAlso Not ValidateReprint(bSilent) Then
                bResult = False
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Returns True when the print may go ahead, after logging first prints and, for documents
    ''' already printed, collecting an authorisation and a reason.
    ''' </summary>
    Private Function ValidateReprint(bSilent As Boolean) As Boolean
        Dim bReprinted As Boolean
        Try
            Dim sSQL As String = ""
            Dim dsData As DataSet
            Dim sDocumentNos As String = ""
            Dim dicReprinted As New Dictionary(Of Long, Integer)
            Dim dicFirstPrint As New Dictionary(Of Long, Integer)

            ' Read once and cached in the shared field; the client preference decides whether
            ' reprints need authority at all.
            If _ynUseReprintAuthority = YesNoType.NotSet Then
                _ynUseReprintAuthority = clsYesNoVar.GetEnumValue(_typConnection, clsClientPreferences.GetClientPrefDefaultID("USE_REPRINT_AUTHORITY", _typConnection))
            End If

            ' With the preference set to No, or with messages suppressed, no prompt can be shown,
            ' so the print is allowed without any audit entry.
            If _ynUseReprintAuthority = YesNoType.No Or (_typConnection.chlHandler IsNot Nothing AndAlso _typConnection.chlHandler.SuppressMessages) Then
                Return True
            End If

            Dim lstDocumentIDs As List(Of Long)
            Dim lReportItemID As Long = clsParamVar.GetID(_typConnection, "LANTAVIA_FORMS_REPORT_ITEM", CInt(ReportItem), ReturnTypes.NumField1, False)
            ' Report items with no REPRINT_AUTHORITY_DOCUMENT entry pointing at their parameter ID
            ' skip the check.
            If clsParamVar.GetValue(_typConnection, "REPRINT_AUTHORITY_DOCUMENT", ReturnTypes.NumField1, lReportItemID, ReturnTypes.ID, False, True) = "" Then
                Return True
            End If

            lstDocumentIDs = GetDocumentIDs()

            Select Case ReportItem
                Case enumLANTAVIAFormsReportItem.ConsignmentNote, enumLANTAVIAFormsReportItem.WebConsignmentNote, enumLANTAVIAFormsReportItem.WebConsignmentNoteA4
                    ' Each item maps to its document table and print counter column. The query
                    ' returns only documents whose counter is already above zero, meaning they
                    ' were printed before.
                    sSQL = "SELECT PrintCount AS PrintFlag, Consignment_Number AS DocumentNo, ID FROM TMS_Consignment WHERE ID IN(" & String.Join(",", lstDocumentIDs) & ") "
                    sSQL &= " AND PrintCount > 0 "
                Case enumLANTAVIAFormsReportItem.ConsignmentLabel
                    sSQL = "SELECT LabelPrintCount AS PrintFlag, Consignment_Number AS DocumentNo, ID FROM TMS_Consignment WHERE ID IN(" & String.Join(",", lstDocumentIDs) & ") "
                    sSQL &= " AND LabelPrintCount > 0 "
                Case enumLANTAVIAFormsReportItem.TMSInvoice, enumLANTAVIAFormsReportItem.TMSInvoiceSummary, enumLANTAVIAFormsReportItem.WMSInvoice, enumLANTAVIAFormsReportItem.DebtorInvoice
                    sSQL = "SELECT InvoicePrintedFlag AS PrintFlag, InvoiceNo AS DocumentNo, ID FROM FMS_InvoiceHeader WHERE ID IN (" & String.Join(",", GetDocumentIDs()) & ") "
                    sSQL &= " AND InvoicePrintedFlag > 0 "
                Case enumLANTAVIAFormsReportItem.Manifest, enumLANTAVIAFormsReportItem.ManifestSummary, enumLANTAVIAFormsReportItem.ManifestDetail, enumLANTAVIAFormsReportItem.ManifestDriverSheet
                    sSQL = "SELECT PrintedFlag AS PrintFlag, ManifestNumber AS DocumentNo, ID FROM TMS_Manifest WHERE ID IN (" & String.Join(",", GetDocumentIDs()) & ") "
                    sSQL &= " AND PrintedFlag > 0 "
                Case enumLANTAVIAFormsReportItem.ManifestPickList
                    sSQL = "SELECT PickListPrintCount AS PrintFlag, ManifestNumber AS DocumentNo, ID FROM TMS_Manifest WHERE ID IN(" & String.Join(",", GetDocumentIDs()) & ")"
                    sSQL &= " AND PickListPrintCount > 0 "
                Case enumLANTAVIAFormsReportItem.PickSlip
                    sSQL = "SELECT PickSlipPrintCount AS PrintFlag, OrderNo + '-' + BackorderNo AS DocumentNo, ID FROM CustomerOrder WHERE ID IN (" & String.Join(",", GetDocumentIDs()) & ") "
                    sSQL &= " AND PickSlipPrintCount > 0 "
                Case enumLANTAVIAFormsReportItem.DespatchNote
                    sSQL = "SELECT DespatchPrintCount AS PrintFlag, OrderNo + '-' + BackorderNo AS DocumentNo, ID FROM CustomerOrder WHERE ID IN (" & String.Join(",", GetDocumentIDs()) & ") "
                    sSQL &= " AND DespatchPrintCount > 0 "
                Case Else
                    Return True
            End Select

            ' Every document starts as a first print; rows returned by the query are moved into
            ' dicReprinted below.
            For Each lDocumentID As Long In lstDocumentIDs
                dicFirstPrint.Add(lDocumentID, 0)
            Next

            dsData = _typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    ' None was printed before, so every document is logged as a first print
                    ' without a transaction, and printing proceeds.
                    clsRePrintAuditLog.InsertRePrintEntries(ReportItem, _typConnection.chlHandler.UserID, 0, "", dicFirstPrint, _typConnection, False)
                    Return True

                Case TrueFalseErrorType.False
                    For Each drRow As DataRow In dsData.Tables(0).Rows
                        dicReprinted.Add(CLng(drRow("ID")), CInt(drRow("PrintFlag")))
                        dicFirstPrint.Remove(CLng(drRow("ID")))
                        bReprinted = True
                        ' The first nine document numbers are listed one per line; each later row
                        ' adds another "..." line.
                        If dicReprinted.Count < 10 Then
                            If sDocumentNos <> "" Then sDocumentNos &= vbCrLf
                            sDocumentNos &= drRow("DocumentNo").ToString
                        Else
                            sDocumentNos &= vbCrLf & "..."
                        End If
                    Next

                    If bReprinted Then
                        Dim frmPrompt As Form
                        Dim lReasonID As Long
                        Dim sManualReason As String = ""
                        Dim txtReason As New AdvancedTextBox.AdvancedTextBox
                        Dim bSuccess As Boolean
                        ' The prompt shows the audit log of the first reprinted document, with the
                        ' joined document numbers and the next print count.
                        Dim typAuditLog As cls_RePrintAuditLog = clsRePrintAuditLog.GetRePrintAuditLog(ReportItem, dicReprinted.Keys.ElementAtOrDefault(0), _typConnection)
                        typAuditLog._DocumentNo = sDocumentNos
                        typAuditLog.ReportItem = CInt(ReportItem)
                        typAuditLog.PrintCount += 1
                        Dim lAuthorisedUserID As Long

                        frmPrompt = _typConnection.chlHandler.ApplicationObject.GetForm("mnuRePrintPrompt")
                        CType(frmPrompt, clsRePrintAuditLog.IRePrintAuthority).RePrintAuditLog = typAuditLog
                        ' Anything other than Yes from the authority prompt cancels the whole
                        ' print.
                        If frmPrompt.ShowDialog() <> DialogResult.Yes Then
                            Return False
                        End If
                        lAuthorisedUserID = CType(frmPrompt, clsRePrintAuditLog.IRePrintAuthority).AuthorisedUserID

                        _typConnection.chlHandler.GetMLMessage("RePrintDescription")
                        _typConnection.prmParameters.BrowseParameter("REPRINT_REASON", txtReason)
                        lReasonID = txtReason.ID
                        ' A reason ID of zero or less, meaning none was chosen, cancels the print.
                        If lReasonID <= 0 Then
                            Return False
                        End If

                        ' Reasons with FlagField1 = 1 require free text; cancelling that text
                        ' dialog also cancels the print.
                        If _typConnection.prmParameters.GetParamClass("REPRINT_REASON", lReasonID).FlagField1 = 1 Then
                            Dim frmManualReason As New frmTextSelection(_typConnection)
                            frmManualReason.HeaderText = "Enter Manual Reason"
                            frmManualReason.SelectionText = "Manual Reason"
                            frmManualReason.ShowDialog()
                            If frmManualReason.Successful Then
                                sManualReason = frmManualReason.EnteredText
                            Else
                                Return False
                            End If
                        End If

                        ' Both audit inserts run in one transaction, so the reprint entries and
                        ' the first-print entries are committed together or reported as a failure.
                        If Not _typConnection.dbcConnector.BeginTransaction() Then
                            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Return False
                        End If

                        bSuccess = clsRePrintAuditLog.InsertRePrintEntries(ReportItem, lAuthorisedUserID, lReasonID, sManualReason, dicReprinted, _typConnection, True)
                        If bSuccess AndAlso dicFirstPrint.Count > 0 Then
                            bSuccess = clsRePrintAuditLog.InsertRePrintEntries(ReportItem, _typConnection.chlHandler.UserID, 0, "", dicFirstPrint, _typConnection, True)
                        End If
                        If bSuccess Then
                            bSuccess = _typConnection.dbcConnector.CommitTransaction()
                        End If
                        If Not bSuccess Then
                            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Return False
                        End If
                    End If
            End Select

            Return True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Used by ValidateReprint and PostProcess to turn the chosen criteria value into a list of
    ''' document IDs.
    ''' </summary>
    Private Function GetDocumentIDs() As List(Of Long)
        Dim lstResult As New List(Of Long)
        Try
            ' With several criteria, the first key containing "ID" is used; otherwise index 0 is
            ' used. The match is case-sensitive and can be anywhere in the name, so LANTAVIA_DebtorID
            ' also matches. Hashtable order decides which key comes first.
            Dim iKeyIndex As Integer = 0
            If Criteria.Count > 1 Then
                For iIndex As Integer = 0 To Criteria.Count - 1
                    If CStr(Criteria.Keys.Cast(Of Object).ElementAtOrDefault(iIndex)).Contains("ID") Then
                        iKeyIndex = iIndex
                        Exit For
                    End If
                Next
            End If

            ' A single Long gives a one-item list. A List(Of Long) is returned as that same list
            ' object. A Dictionary gives its keys. Any other type, such as Integer or String,
            ' gives an empty list.
            If TypeOf Criteria.Values.Cast(Of Object).ElementAtOrDefault(iKeyIndex) Is Long Then
                lstResult.Add(CLng(Criteria.Values.Cast(Of Object).ElementAtOrDefault(iKeyIndex)))
            ElseIf TypeOf Criteria.Values.Cast(Of Object).ElementAtOrDefault(iKeyIndex) Is List(Of Long) Then
                lstResult = CType(Criteria.Values.Cast(Of Object).ElementAtOrDefault(iKeyIndex), List(Of Long))
            ElseIf TypeOf Criteria.Values.Cast(Of Object).ElementAtOrDefault(iKeyIndex) Is Dictionary(Of Long, String) Then
                lstResult = CType(Criteria.Values.Cast(Of Object).ElementAtOrDefault(iKeyIndex), Dictionary(Of Long, String)).Keys.ToList
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstResult
    End Function

    Private Sub BeforeXtraReportPrint(sender As Object, e As PrintEventArgs)
    End Sub

    ''' <summary>
    ''' Renders one copy of the MELNEREX form for the given criteria and sends it to the
    ''' destination. It returns a Boolean boxed as Object. Validation and overrides have already run
    ''' before it is called.
    ''' </summary>
    Private Function PrintLANTAVIAFormsReport(hstFilterCriteria As Hashtable, typCopyDetail As CopyDetail, lstReplacements As List(Of cls_MELNEREX_Replacement)) As Object
        Dim bResult As Boolean = False
        Try
            Dim typPrintTool As ReportPrintTool
            Dim sQuery As String

            Select Case ReportItem
                Case enumLANTAVIAFormsReportItem.None
                    Return bResult
            End Select

            ' Nothing means an override form already printed every ID for this copy, so the copy
            ' counts as done without output.
            If hstFilterCriteria Is Nothing Then
                bResult = True
                Return bResult
            End If

            typPrintTool = Nothing
            sQuery = ""

            ' Resolved from the first copy's criteria and kept on the property, so later copies
            ' and the preview share the same email and export defaults.
            If PrintingOptions Is Nothing Then
                PrintingOptions = GetPrintingOption(hstFilterCriteria)
            End If

            ' The form is loaded fresh on every call from _typReportFormat, whose form ID
            ' ProcessConfiguredOverrides may have swapped for this call.
            _typForm = _dbMELNEREXForm.GetMELNEREX_Form(_typReportFormat.MELNEREXFormID)
            If _typForm.ID = 0 Then
                Throw New Exception("Report " & ReportItem.ToString & " not linked to a MELNEREX_Form, or MELNEREX Form not loaded")
            End If

            If _typForm._XtraReport Is Nothing Then Return bResult

            SetWatermarkDefaults(typCopyDetail)

            If OverrideDataSource IsNot Nothing Then
                SetDataSourceFromOverride(typCopyDetail)
            Else
                ' The data check uses a top-1 query. Only with MustHaveData does an empty result
                ' stop the copy; otherwise an empty report is still rendered.
                If Not InterrogateData(BuildReportFilterQuery(_typForm, hstFilterCriteria, lstReplacements, 1)) AndAlso MustHaveData Then
                    Return bResult
                End If

                sQuery = BuildReportFilterQuery(_typForm, hstFilterCriteria, lstReplacements, 0)

                Dim sqlSource As SqlDataSource = CType(_typForm._XtraReport.DataSource, SqlDataSource)
                If sqlSource Is Nothing Then
                    clsCommonFunctions.DebugWriteline("Should never happen, unless Report SAVED without any Builder/Report/View (Data)")
                    Return bResult
                End If
                ' The command timeout is raised to 300 because the generated queries can be
                ' long-running.
                sqlSource.ConnectionOptions.DbCommandTimeout = 300
                ' The handler fills the connection parameters from the application's database
                ' connector each time DevExpress opens this data source.
                AddHandler sqlSource.ConfigureDataConnection, AddressOf SourceConfigureDataConnection
                ' This is a process-wide switch, turned off so that the generated text, which
                ' starts with SET and BEGIN TRANSACTION rather than a single SELECT, is accepted
                ' as a custom query.
                SqlDataSource.DisableCustomQueryValidation = True

                ' The first query of the stored data source is taken as the main report query and
                ' receives the full generated SQL.
                Dim sqlQuery As CustomSqlQuery = CType(sqlSource.Queries(0), CustomSqlQuery)
                sqlQuery.Sql = sQuery
                sqlQuery.Name = sqlQuery.Name

                ' Sets a process-wide permission manager in Deny mode, so report scripts cannot
                ' run for any report the process renders afterwards.
                ScriptPermissionManager.GlobalInstance = New ScriptPermissionManager(ExecutionMode.Deny)

                _typForm._XtraReport.DataSource.Connection.ConnectionString = _typConnection.dbcConnector.GetNewConnection().ConnectionString

                ' The Print Info query is rewritten for each copy, so each copy can show its own
                ' header.
                ConfigurePrintInfoTable(sqlSource, typCopyDetail)
            End If

            _typForm._XtraReport.ShowPrintMarginsWarning = False

            ' The preview tool is built once, on the first copy of a top-level report; appended
            ' reports never build one.
            If Not IsAppendedReport() AndAlso CopyControl.IndexOf(typCopyDetail) = 0 Then
                SetPrintToolPreviewForm(typPrintTool, _typForm)
            End If

            ' Masking with 15 removes the AppendedReport flag, so an appended report follows the
            ' same branch as its parent.
            Select Case CType(ReportDestination And 15, enumLANTAVIAFormsOutputDestination)
                Case enumLANTAVIAFormsOutputDestination.Preview
                    _typForm._XtraReport.CreateDocument()
                    AppendNextReport(_typForm._XtraReport)
                    ConcatToPreviousReport(typCopyDetail, True)
                    bResult = True

                    If IsAppendedReport() Then Return bResult

                    ' A single copy opens a modal ribbon preview. With several copies, only the
                    ' last copy rebuilds the tool on its own report and opens a non-modal preview;
                    ' by then ConcatToPreviousReport has put every earlier copy's pages in front
                    ' of it.
                    If CopyControl.Count = 1 Then
                        typPrintTool.ShowRibbonPreviewDialog()
                    ElseIf CopyControl.IndexOf(typCopyDetail) = CopyControl.Count - 1 Then
                        SetPrintToolPreviewForm(typPrintTool, _typForm)
                        typPrintTool.ShowRibbonPreview()
                    End If

                Case enumLANTAVIAFormsOutputDestination.Printer
                    ' Without PrinterSettings a print dialog asks for printer, copies and
                    ' collation, and cancelling returns False. With settings, those values and the
                    ' page range are copied from them.
                    If PrinterSettings Is Nothing Then
                        Dim frmPrintPreview As New Print_Preview.PrintPreview(False)
                        frmPrintPreview.LANTAVIAFormsNumberOfCopiesToPrint = _lNumberOfCopiesForPrinter
                        frmPrintPreview.LANTAVIAFormsCollateCopies = _bCollateCopies
                        If frmPrintPreview.ShowPrintDialogLANTAVIAForms(PrinterSettings) <> DialogResult.OK Then
                            Return False
                        End If
                        _lNumberOfCopiesForPrinter = frmPrintPreview.LANTAVIAFormsNumberOfCopiesToPrint
                        _bCollateCopies = frmPrintPreview.LANTAVIAFormsCollateCopies
                    Else
                        _lNumberOfCopiesForPrinter = PrinterSettings.Copies
                        _lPrintRangeFrom = PrinterSettings.FromPage
                        _lPrintRangeTo = PrinterSettings.ToPage
                        _bCollateCopies = PrinterSettings.Collate
                    End If

                    _typForm._XtraReport.PrinterName = PrinterSettings.PrinterName
                    _typForm._XtraReport.CreateDocument()
                    AppendNextReport(_typForm._XtraReport)
                    bResult = True

                    ' An appended report stops here, so its parent adds the rendered pages and
                    ' prints them as one job.
                    If IsAppendedReport() Then Return bResult

                    ' Copies after the first have no tool yet, because only index 0 builds one
                    ' above.
                    If typPrintTool Is Nothing Then
                        SetPrintToolPreviewForm(typPrintTool, _typForm)
                    End If
                    AddHandler typPrintTool.PrintingSystem.StartPrint, AddressOf PrintingSystem_StartPrint
                    typPrintTool.PrintingSystem.ShowPrintStatusDialog = False
                    ' The printer path never calls ConcatToPreviousReport, so each entry in
                    ' CopyControl is sent as a separate print job.
                    typPrintTool.Print()
                    typPrintTool.Dispose()
                    _typForm._XtraReport.Dispose()

                Case enumLANTAVIAFormsOutputDestination.SaveToPDF
                    _typForm._XtraReport.CreateDocument()
                    AppendNextReport(_typForm._XtraReport)
                    ConcatToPreviousReport(typCopyDetail, False)
                    bResult = True

                    If IsAppendedReport() Then Return bResult

                    ' The export happens only on the last copy, from ReportObject. For example,
                    ' with 3 copies, index 0 becomes ReportObject, indices 1 and 2 add their
                    ' pages, and the export at index 2 contains all three.
                    If CopyControl.IndexOf(typCopyDetail) + 1 = CopyControl.Count Then
                        ReportObject.ExportOptions.Pdf.ImageQuality = PdfJpegImageQuality.Medium
                        If ReportFilename.Trim.Length = 0 Then
                            ReportObject.ExportToPdf(ReportStream)
                        Else
                            ReportObject.ExportToPdf(ReportFilename)
                        End If
                        _typForm.Dispose(_typConnection, True)
                    End If

                Case enumLANTAVIAFormsOutputDestination.SaveToHTML
                    _typForm._XtraReport.CreateDocument()
                    AppendNextReport(_typForm._XtraReport)
                    ConcatToPreviousReport(typCopyDetail, False)
                    bResult = True

                    If IsAppendedReport() Then Return bResult

                    If CopyControl.IndexOf(typCopyDetail) + 1 = CopyControl.Count Then
                        ' A stream export embeds images in the HTML; a file export uses the
                        ' default HTML options.
                        If ReportFilename.Trim.Length = 0 Then
                            Dim htmlOptions As New HtmlExportOptions
                            htmlOptions.EmbedImagesInHTML = True
                            ReportObject.ExportToHtml(ReportStream, htmlOptions)
                        Else
                            ReportObject.ExportToHtml(ReportFilename)
                        End If
                        _typForm.Dispose(_typConnection, True)
                    End If

                Case enumLANTAVIAFormsOutputDestination.SaveToImageFormat
                    _typForm._XtraReport.CreateDocument()
                    AppendNextReport(_typForm._XtraReport)
                    ConcatToPreviousReport(typCopyDetail, False)
                    bResult = True

                    If IsAppendedReport() Then Return bResult

                    ' Exports every page of the merged report into one image, in the format chosen
                    ' by ImageFormatID.
                    If CopyControl.IndexOf(typCopyDetail) + 1 = CopyControl.Count Then
                        Dim imgOptions As New ImageExportOptions
                        imgOptions.Format = clsCommonFunctions.GetImagingFormat(_lImageFormatID, _typConnection)
                        imgOptions.ExportMode = ImageExportMode.SingleFile
                        If ReportFilename.Trim.Length = 0 Then
                            ReportObject.ExportToImage(ReportStream, imgOptions)
                        Else
                            ReportObject.ExportToImage(ReportFilename, imgOptions)
                        End If
                        _typForm.Dispose(_typConnection, True)
                    End If

                Case Else
                    clsCommonFunctions.DebugWriteline("Not implemented yet")
                    bResult = False
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        Finally
            ' Runs on every exit, including the early Returns above, so the loaded form is
            ' released whatever the outcome.
            If _typForm IsNot Nothing Then _typForm.Dispose(_typConnection, False)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Builds an in-memory DataSet in place of the SQL data source; the table names must match what
    ''' the form's layout binds to.
    ''' </summary>
    Private Sub SetDataSourceFromOverride(typCopyDetail As Object)
        Try
            Dim dsReport As New DataSet
            dsReport.Tables.Add(OverrideDataSource.Table.Copy)
            ' Renaming the copied table to the form's DataSourceName lets the report's bindings
            ' find the override data.
            dsReport.Tables(0).TableName = _typForm.DataSourceName

            Dim sSQL As String
            Dim dsData As DataSet
            Dim dtTable As DataTable

            sSQL = _typCommon.GetSQL_PrintInfo(typCopyDetail, CopyControl)
            dsData = _typConnection.dbcConnector.GetDataSet(sSQL)
            If _typConnection.dbcConnector.DatasetIsEmpty(dsData) = TrueFalseErrorType.Error Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                dtTable = dsData.Tables(0)
                dsData.Tables.Remove(dtTable)
                dtTable.TableName = "Print Info"
                dsReport.Tables.Add(dtTable)
            End If

            ' Company details come from the first row of the _ivCompanyInfo view. On a query error
            ' the table is left out and the error is reported.
            dsData = _typConnection.dbcConnector.GetDataSet(" SELECT TOP 1 * FROM [_ivCompanyInfo] ")
            If _typConnection.dbcConnector.DatasetIsEmpty(dsData) = TrueFalseErrorType.Error Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                dtTable = dsData.Tables(0)
                dsData.Tables.Remove(dtTable)
                dtTable.TableName = "Company Info"
                dsReport.Tables.Add(dtTable)
            End If

            _typForm._XtraReport.DataSource = dsReport

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the stored copy count, collation and page range to the job at the moment it starts,
    ''' then resets them so the next job starts from one copy, collated.
    ''' </summary>
    Private Sub PrintingSystem_StartPrint(sender As Object, e As PrintDocumentEventArgs)
        Try
            If _lNumberOfCopiesForPrinter = 0 Then _lNumberOfCopiesForPrinter = 1
            e.PrintDocument.PrinterSettings.Copies = CShort(_lNumberOfCopiesForPrinter)
            e.PrintDocument.PrinterSettings.Collate = _bCollateCopies
            ' The page range is applied only when both bounds are above zero, so a range of 0 to 5
            ' prints every page.
            If _lPrintRangeFrom > 0 AndAlso _lPrintRangeTo > 0 Then
                e.PrintDocument.PrinterSettings.FromPage = CInt(_lPrintRangeFrom)
                e.PrintDocument.PrinterSettings.ToPage = CInt(_lPrintRangeTo)
            End If
            _lNumberOfCopiesForPrinter = 1
            _bCollateCopies = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for any item other than the debtor documents and statements handled here.
    ''' </summary>
    Private Function GetPrintingOption(hstFilterCriteria As Hashtable) As Print_Preview.PrintingOptions
        Dim typResult As Print_Preview.PrintingOptions = Nothing
        Try
            Select Case ReportItem
                Case enumLANTAVIAFormsReportItem.DebtorInvoice, enumLANTAVIAFormsReportItem.DebtorCreditNote, enumLANTAVIAFormsReportItem.DebtorServiceInvoice, enumLANTAVIAFormsReportItem.DebtorServiceCreditNote
                    ' These invoice types read the class's Criteria and need its first value to be
                    ' a Long invoice ID. The statement branch below reads the table passed in.
                    If TypeOf Criteria.Values.Cast(Of Object).ElementAtOrDefault(0) Is Long Then
                        Select Case clsInvoice.GetInvoiceRecordType_ByInvoiceID(CLng(Criteria.Values.Cast(Of Object).ElementAtOrDefault(0)), _typConnection)
                            Case eInvoiceRecordType.DebtorInvoice
                                typResult = clsPrintingOption.GetDebtorInvoicePrintingOption(CLng(Criteria.Values.Cast(Of Object).ElementAtOrDefault(0)), _typConnection)
                            Case eInvoiceRecordType.DebtorServiceInvoice
                                typResult = clsPrintingOption.GetDebtorServiceInvoicePrintingOption(CLng(Criteria.Values.Cast(Of Object).ElementAtOrDefault(0)), _typConnection)
                            Case eInvoiceRecordType.DebtorCreditNote
                                typResult = clsPrintingOption.GetDebtorCreditNotesPrintingOption(CLng(Criteria.Values.Cast(Of Object).ElementAtOrDefault(0)), _typConnection)
                            Case eInvoiceRecordType.DebtorServiceCreditNote
                                typResult = clsPrintingOption.GetDebtorServiceCreditNotesPrintingOption(CLng(Criteria.Values.Cast(Of Object).ElementAtOrDefault(0)), _typConnection)
                        End Select
                    End If

                Case enumLANTAVIAFormsReportItem.DebtorStatement
                    ' Statements require LANTAVIA_DebtorID and LANTAVIA_GLPeriodID in the criteria.
                    Dim lDebtorID As Long = CLng(hstFilterCriteria("LANTAVIA_DebtorID"))
                    ' Both IDs are required; a missing key converts to 0, and the lookups then run
                    ' for ID 0.
                    Dim lGLPeriodID As Long = CLng(hstFilterCriteria("LANTAVIA_GLPeriodID"))
                    Dim typCalendar As New cls_FMS_GL_Calendar
                    Dim typDebtor As New cls_Debtor
                    typCalendar = clsGL_Calendar.GetFMS_GL_Calendar(lGLPeriodID, _typConnection)
                    typDebtor = clsDebtor.GetDebtor(lDebtorID, _typConnection, True, False)
                    typResult = clsPrintingOption.GetDebtorStatementPrintingOption(lDebtorID, typDebtor.DebtorNo, typDebtor.DebtorName, typCalendar, _typConnection)
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

    ''' <summary>
    ''' Copies email recipient, subject, body and export defaults from PrintingOptions onto the
    ''' report's export options. It also installs a command handler that receives PrintingOptions.
    ''' </summary>
    Private Sub UsePrintingOptions(typPrint As ReportPrintTool, typForm As cls_MELNEREX_Form)
        Try
            With typForm._XtraReport.ExportOptions
                If IsNothing(PrintingOptions) Then
                    With .Email
                        .Body = ""
                        .RecipientAddress = ""
                        .Subject = ""
                    End With
                    With .PrintPreview
                        .DefaultDirectory = ""
                        .DefaultFileName = ""
                        .ShowOptionsBeforeExport = False
                        .SaveMode = SaveMode.UsingSaveFileDialog
                        .ActionAfterExport = ActionAfterExport.None
                    End With
                    ' With no options, cloud email still installs its settings and a command
                    ' handler that asks for a save dialog.
                    If _bCloudEmail Then
                        clsPrintingOption.SetCloudEmailPrintingOptions(PrintingOptions, _typConnection)
                        typForm._XtraReport.PrintingSystem.AddCommandHandler(New clsPrintCommandHandler(True, _typConnection, PrintingOptions))
                    End If
                Else
                    ' The command handler's first argument follows the email save-as flag, and
                    ' ShowOptionsBeforeExport follows it too.
                    typForm._XtraReport.PrintingSystem.AddCommandHandler(New clsPrintCommandHandler(PrintingOptions.Email.ShowSaveAsDialogBeforeMailing, _typConnection, PrintingOptions))
                    With .Email
                        .Body = PrintingOptions.Email.Body
                        .RecipientAddress = PrintingOptions.Email.Receiver
                        .AdditionalRecipients.Clear()
                        .RecipientName = ""
                        .Subject = PrintingOptions.Email.Subject
                    End With
                    .PrintPreview.ShowOptionsBeforeExport = PrintingOptions.Email.ShowSaveAsDialogBeforeMailing
                    With .PrintPreview
                        .DefaultDirectory = PrintingOptions.ExportOptions.FilePath
                        .DefaultFileName = PrintingOptions.ExportOptions.Filename
                        If PrintingOptions.ExportOptions.ShowSaveAsDialogBeforeExport Then
                            .SaveMode = SaveMode.UsingSaveFileDialog
                        Else
                            .SaveMode = SaveMode.UsingDefaultPath
                        End If
                        .ActionAfterExport = ActionAfterExport.AskUser
                    End With
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Hides three printing-system commands, given only by number, on both the print tool and the
    ''' report. It also hides an email button when configured.
    ''' </summary>
    Private Sub SetReportCommandVisibility(ByRef RepPrintTool As ReportPrintTool, typForm As cls_MELNEREX_Form)
        Try
            With RepPrintTool.PrintingSystem
                .SetCommandVisibility(CType(26, PrintingSystemCommand), CommandVisibility.None)
                .SetCommandVisibility(CType(65, PrintingSystemCommand), CommandVisibility.None)
                .SetCommandVisibility(CType(64, PrintingSystemCommand), CommandVisibility.None)
            End With
            With typForm._XtraReport.PrintingSystem
                .SetCommandVisibility(CType(26, PrintingSystemCommand), CommandVisibility.None)
                .SetCommandVisibility(CType(65, PrintingSystemCommand), CommandVisibility.None)
                .SetCommandVisibility(CType(64, PrintingSystemCommand), CommandVisibility.None)
            End With

            ' The second link of the ribbon's Export group is hidden when the HIDE_EMAILAS_BUTTON
            ' hide value under PRINTING_MARGIN is set.
            Dim typDefaultValue As New clsDefaultValueVar(_typConnection, "PRINTING_MARGIN")
            RepPrintTool.PreviewRibbonForm.Ribbon.GetGroupByName("Export").ItemLinks(1).Visible = Not typDefaultValue.GetValue_HideValue("HIDE_EMAILAS_BUTTON")
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Called by DevExpress before the data source opens its connection, so that the query runs
    ''' through the application's connection settings.
    ''' </summary>
    Private Sub SourceConfigureDataConnection(sender As Object, e As ConfigureDataConnectionEventArgs)
        Try
            _typCommon.GetConnectionParametersFromDBConnector(e.ConnectionParameters)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The copy's own watermark wins over the default text. With neither, the report's watermark is
    ''' left as designed.
    ''' </summary>
    Private Sub SetWatermarkDefaults(typCopyDetail As CopyDetail)
        Try
            If _typForm._XtraReport Is Nothing Then Return

            If (typCopyDetail IsNot Nothing AndAlso typCopyDetail.CopyWatermark <> "") Or DefaultWatermarkText <> "" Then
                If typCopyDetail IsNot Nothing AndAlso typCopyDetail.CopyWatermark <> "" Then
                    _typForm._XtraReport.Watermark.Text = typCopyDetail.CopyWatermark
                Else
                    _typForm._XtraReport.Watermark.Text = DefaultWatermarkText
                End If
                _typForm._XtraReport.Watermark.ForeColor = Color.Gray
                _typForm._XtraReport.Watermark.ShowBehind = True
                _typForm._XtraReport.Watermark.TextTransparency = 140
                _typForm._XtraReport.Watermark.Font = New Font("Arial", 36, FontStyle.Bold)
                ' Turned off only when a watermark is applied, so the report does not prompt the
                ' user for parameter values.
                _typForm._XtraReport.RequestParameters = False
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new print tool each time and hands it back through the ByRef parameter. It then
    ''' applies the printing options, window captions, icon, close handlers and button visibility.
    ''' </summary>
    Private Sub SetPrintToolPreviewForm(ByRef typPrintTool As ReportPrintTool, ByRef typForm As cls_MELNEREX_Form)
        Try
            typPrintTool = New ReportPrintTool(typForm._XtraReport, False)
            UsePrintingOptions(typPrintTool, typForm)

            ' PDF output has no window, so the captions, icons and close handlers are skipped when
            ' the SaveToPDF flag is set.
            If Not ReportDestination.HasFlag(enumLANTAVIAFormsOutputDestination.SaveToPDF) AndAlso typPrintTool.PreviewForm IsNot Nothing Then
                typPrintTool.PreviewForm.Text = "Preview using " & typForm.Name
                typPrintTool.PreviewRibbonForm.Text = "Preview using " & typForm.Name
                If PreviewFormIcon IsNot Nothing Then
                    typPrintTool.PreviewRibbonForm.Icon = PreviewFormIcon
                    typPrintTool.PreviewForm.Icon = PreviewFormIcon
                End If

                ' Removing each handler before adding it keeps a single subscription when the same
                ' preview forms are set up again for the last copy.
                RemoveHandler typPrintTool.PreviewRibbonForm.FormClosed, AddressOf PreviewRibbonForm_FormClosed
                RemoveHandler typPrintTool.PreviewForm.FormClosed, AddressOf PreviewForm_FormClosed
                AddHandler typPrintTool.PreviewRibbonForm.FormClosed, AddressOf PreviewRibbonForm_FormClosed
                AddHandler typPrintTool.PreviewForm.FormClosed, AddressOf PreviewForm_FormClosed

                ' SaveState makes the preview windows remember their size and position between
                ' uses.
                typPrintTool.PreviewForm.SaveState = True
                typPrintTool.PreviewRibbonForm.SaveState = True

                SetReportCommandVisibility(typPrintTool, typForm)
            End If

            ' A non-empty PrinterName from PrinterSettings is passed on to the tool, so printing
            ' from the preview defaults to that printer.
            If typPrintTool.PrinterSettings IsNot Nothing AndAlso PrinterSettings IsNot Nothing AndAlso PrinterSettings.PrinterName <> "" Then
                typPrintTool.PrinterSettings.PrinterName = PrinterSettings.PrinterName
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' A form whose data source has no query named "Print Info" is left unchanged.
    ''' </summary>
    Private Sub ConfigurePrintInfoTable(ByRef sqlSource As SqlDataSource, typCopyDetail As CopyDetail)
        Try
            Dim sqlQuery As CustomSqlQuery = CType(sqlSource.Queries("Print Info"), CustomSqlQuery)
            If sqlQuery Is Nothing Then Return

            sqlQuery.Sql = _typCommon.GetSQL_PrintInfo(typCopyDetail, CopyControl)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Merges copies into one document. For example, in preview with copies A, B and C: A becomes
    ''' ReportObject, B's pages are appended to it, then at C, the last copy, A and B's pages are
    ''' inserted in front of C. That way the report shown in the preview holds all three.
    ''' </summary>
    Private Sub ConcatToPreviousReport(typCopyDetail As CopyDetail, Optional bIsForPreview As Boolean = False)
        Try
            If IsAppendedReport() Then Return

            Dim iCopyIndex As Integer = CopyControl.IndexOf(typCopyDetail)
            If iCopyIndex = 0 Then
                ReportObject = _typForm._XtraReport
            ElseIf bIsForPreview AndAlso iCopyIndex = CopyControl.Count - 1 Then
                _typForm._XtraReport.PrintingSystem.ContinuousPageNumbering = True
                For iPage As Integer = 0 To ReportObject.PrintingSystem.Pages.Count - 1
                    _typForm._XtraReport.PrintingSystem.Pages.Insert(iPage, ReportObject.PrintingSystem.Pages(iPage))
                Next
                _typForm._XtraReport.PrintingSystem.ContinuousPageNumbering = True
            Else
                ReportObject.PrintingSystem.ContinuousPageNumbering = True
                ReportObject.Pages.AddRange(_typForm._XtraReport.PrintingSystem.Pages)
                ReportObject.PrintingSystem.ContinuousPageNumbering = True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Writes printed flags or counters back for the printed documents. Each item reads its own
    ''' criteria key. A missing key makes GetType fail, the handler reports it, and no flag is
    ''' written.
    ''' </summary>
    Private Sub PostProcess()
        Try
            If Criteria Is Nothing Then Return

            Select Case ReportItem
                Case enumLANTAVIAFormsReportItem.ConsignmentNote
                    Dim sKeyName As String
                    ' Consignment notes accept either a ConsignmentID or an ID key; values other
                    ' than Long or List(Of Long) write nothing.
                    If Criteria.ContainsKey("ConsignmentID") Then
                        sKeyName = "ConsignmentID"
                    Else
                        sKeyName = "ID"
                    End If
                    Dim typConsignmentKey As Type = Criteria(sKeyName).GetType
                    If typConsignmentKey = GetType(Long) Then
                        clsConsignment.UpdatePrintedFlag(DirectCast(Criteria(sKeyName), Long), YesNoType.Yes, _typConnection)
                    ElseIf typConsignmentKey = GetType(List(Of Long)) Then
                        clsConsignment.UpdatePrintedFlag(DirectCast(Criteria(sKeyName), List(Of Long)), YesNoType.Yes, _typConnection)
                    End If

                Case enumLANTAVIAFormsReportItem.WebConsignmentNote, enumLANTAVIAFormsReportItem.WebConsignmentNoteA4
                    ' Web prints set the flag only when the SET_PRINTED_FLAG_FOR_WEB_PRINT default
                    ' under WEB equals Yes.
                    If (New clsDefaultValueVar(_typConnection, "WEB")).GetValue_DefaultValue("SET_PRINTED_FLAG_FOR_WEB_PRINT") = clsYesNoVar.Yes(_typConnection) Then
                        Dim typWebKey As Type = Criteria("ConsignmentID").GetType
                        If typWebKey = GetType(Long) Then
                            clsConsignment.UpdatePrintedFlag(DirectCast(Criteria("ConsignmentID"), Long), YesNoType.Yes, _typConnection)
                        ElseIf typWebKey = GetType(List(Of Long)) Then
                            clsConsignment.UpdatePrintedFlag(DirectCast(Criteria("ConsignmentID"), List(Of Long)), YesNoType.Yes, _typConnection)
                        End If
                    End If

                Case enumLANTAVIAFormsReportItem.TMSInvoice, enumLANTAVIAFormsReportItem.TMSInvoiceSummary, enumLANTAVIAFormsReportItem.TMSCreditNote,
                     enumLANTAVIAFormsReportItem.WMSInvoice, enumLANTAVIAFormsReportItem.WMSCreditNote,
                     enumLANTAVIAFormsReportItem.DebtorInvoice, enumLANTAVIAFormsReportItem.DebtorCreditNote
                    Dim typInvoiceKey As Type = Criteria("InvoiceID").GetType
                    If typInvoiceKey = GetType(Long) Then
                        clsInvoice.UpdatePrintedFlag(DirectCast(Criteria("InvoiceID"), Long), YesNoType.Yes, _typConnection)
                    ElseIf typInvoiceKey = GetType(Dictionary(Of Long, String)) Then
                        clsInvoice.UpdatePrintedFlag(DirectCast(Criteria("InvoiceID"), Dictionary(Of Long, String)), YesNoType.Yes, _typConnection)
                    End If

                Case enumLANTAVIAFormsReportItem.ConsignmentLabel, enumLANTAVIAFormsReportItem.WebConsignmentLabel
                    Dim typLabelKey As Type = Criteria("ConsignmentID").GetType
                    If typLabelKey = GetType(Long) Then
                        clsConsignment.IncrementLabelPrintCounter(DirectCast(Criteria("ConsignmentID"), Long), _typConnection)
                    ElseIf typLabelKey = GetType(List(Of Long)) Then
                        clsConsignment.IncrementLabelPrintCounter(DirectCast(Criteria("ConsignmentID"), List(Of Long)), _typConnection)
                    ElseIf typLabelKey = GetType(Dictionary(Of Long, String)) Then
                        clsConsignment.IncrementLabelPrintCounter(DirectCast(Criteria("ConsignmentID"), Dictionary(Of Long, String)), _typConnection)
                    End If

                Case enumLANTAVIAFormsReportItem.Manifest, enumLANTAVIAFormsReportItem.ManifestSummary, enumLANTAVIAFormsReportItem.ManifestDetail, enumLANTAVIAFormsReportItem.ManifestDriverSheet
                    ' Manifest items take a single ManifestID converted with CLng, so a list value
                    ' would fail here.
                    clsTMS_Manifest.UpdatePrintedFlag(CLng(Criteria("ManifestID")), YesNoType.Yes, _typConnection)

                Case enumLANTAVIAFormsReportItem.ManifestPickList
                    clsTMS_Manifest.UpdatePickListPrintCount(CLng(Criteria("ManifestID")), YesNoType.Yes, _typConnection)

                Case enumLANTAVIAFormsReportItem.PickSlip, enumLANTAVIAFormsReportItem.DespatchNote
                    Dim bPickSlip As Boolean = ReportItem = enumLANTAVIAFormsReportItem.PickSlip
                    Dim bDespatch As Boolean = ReportItem = enumLANTAVIAFormsReportItem.DespatchNote
                    Dim typOrderKey As Type = Criteria("CustomerOrderID").GetType
                    If typOrderKey = GetType(Long) Then
                        clsCustomerOrder.UpdateFlags(DirectCast(Criteria("CustomerOrderID"), Long), bPickSlip, bDespatch, _typConnection)
                    ElseIf typOrderKey = GetType(List(Of Long)) Then
                        clsCustomerOrder.UpdateFlags(DirectCast(Criteria("CustomerOrderID"), List(Of Long)), bPickSlip, bDespatch, _typConnection)
                    End If

                Case enumLANTAVIAFormsReportItem.BulkPickSlip
                    ' Bulk pick slips accept either a list of IDs, processed one by one, or a
                    ' single Long.
                    If TypeOf Criteria("BulkPickSlipID") Is List(Of Long) Then
                        For Each lBulkPickSlipID As Long In DirectCast(Criteria("BulkPickSlipID"), List(Of Long))
                            clsCustomerOrder.PrintBulkPick_PostProcess(lBulkPickSlipID, _typConnection)
                        Next
                    Else
                        clsCustomerOrder.PrintBulkPick_PostProcess(DirectCast(Criteria("BulkPickSlipID"), Long), _typConnection)
                    End If

                Case enumLANTAVIAFormsReportItem.BulkDespatchDocket
                    clsCustomerOrder.PrintBulkDespatchDocket_PostProcess(DirectCast(Criteria("BulkPickSlipID"), Long), _typConnection)

                Case enumLANTAVIAFormsReportItem.PackageLabel
                    ' Package labels take their IDs from GetDocumentIDs, so whichever value type
                    ' that method supports works here.
                    clsPackagePrint.UpdateIsPrintedFlag(GetDocumentIDs(), _typConnection)

                Case enumLANTAVIAFormsReportItem.SalesOrderBulkSlip
                    clsSalesOrderBulkSlip.IncrementPrintVersion(DirectCast(Criteria("ID"), Long), _typConnection)

                Case enumLANTAVIAFormsReportItem.TransportPackageLabel
                    If TypeOf Criteria("ID") Is List(Of Long) Then
                        clsTransportPackage.SetPrintedFlag(DirectCast(Criteria("ID"), List(Of Long)), YesNoType.Yes, _typConnection)
                    Else
                        clsTransportPackage.SetPrintedFlag(CInt(Criteria("ID")), YesNoType.Yes, _typConnection)
                    End If
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the complete SQL text for a form: the select, the filter or ordering join, the
    ''' replacements, the parameter values and the transaction wrapper. A non-zero lTopRows limits
    ''' the rows, as in the data check.
    ''' </summary>
    Private Function BuildReportFilterQuery(typForm As cls_MELNEREX_Form, hstFilterCriteria As Hashtable, lstReplacements As List(Of cls_MELNEREX_Replacement), Optional lTopRows As Long = 0) As String
        Dim sResult As String = String.Empty
        Dim sFilter As String = ""
        Try
            ' With no criteria, the select runs without filter or ordering, so every row the
            ' form's view returns is printed.
            If hstFilterCriteria.Count = 0 Then
                sResult = typForm.GenerateSelect(_typConnection, True, "", lTopRows, False)
            Else
                ' For the older server versions, GenerateSelect is given the class Criteria's
                ' first key name and a WHERE filter. Newer versions use a VALUES join that keeps
                ' the IDs in the order given.
                Select Case _typConnection.dbcConnector.SQLServerVersion
                    Case ESQLVersion.SQL2000 To ESQLVersion.SQL2005
                        sResult = typForm.GenerateSelect(_typConnection, True, Criteria.Keys.Cast(Of Object).ElementAtOrDefault(0).ToString, lTopRows, False)
                        sFilter = BuildFilterFromHashTable(hstFilterCriteria)
                        sResult = sResult & vbCrLf & sFilter
                    Case Else
                        ' For newer servers, the WHERE from BuildFilterFromHashTable is added only
                        ' with more than one criterion, because a single key is already covered by
                        ' the ordering join.
                        sResult = typForm.GenerateSelect(_typConnection, False, "", lTopRows, False)
                        sResult &= BuildNaturalOrderFilter(hstFilterCriteria)
                        sFilter = ""
                        If hstFilterCriteria.Count > 1 Then
                            sFilter = BuildFilterFromHashTable(hstFilterCriteria)
                            sResult = sResult & vbCrLf & sFilter
                        End If
                End Select
            End If

            ' Literal replacements run before LANTAVIA_ substitution, so a replacement may produce SET
            ' or AS text that the second pass then fills in.
            sResult = BuildReportQuery_ReplaceValues(sResult, lstReplacements)
            sResult = BuildReportQuery_ReplaceParameterValues(typForm, hstFilterCriteria, sResult)

            ' The result is wrapped as SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED, BEGIN
            ' TRANSACTION, the query, then COMMIT TRANSACTION, so the report reads without waiting
            ' on locks.
            sResult = "SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED" & vbCrLf & "BEGIN TRANSACTION " & sResult
            sResult &= " COMMIT TRANSACTION "

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function

    Private Function WhereClauseMerge(sWhereClause As String, swhereClause2 As String) As String
        Try
            sWhereClause = sWhereClause.Trim
            swhereClause2 = swhereClause2.Trim
            If sWhereClause <> "" And swhereClause2 <> "" Then
                swhereClause2 = swhereClause2.Replace("WHERE ", "AND (")
                If Not swhereClause2.ToUpper.StartsWith("AND") Then
                    swhereClause2 = "AND (" & swhereClause2
                End If
                swhereClause2 &= ")"
            End If
            sWhereClause = sWhereClause & " " & swhereClause2
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sWhereClause
    End Function

    ''' <summary>
    ''' Puts each LANTAVIA_ criteria value into the query text and into any report parameter of the
    ''' same name.
    ''' </summary>
    Private Function BuildReportQuery_ReplaceParameterValues(typForm As cls_MELNEREX_Form, hstFilterCriteria As Hashtable, sQueryAndFilter As String) As String
        Try
            If hstFilterCriteria.Count = 0 Then Return sQueryAndFilter

            Dim sParamName As String = ""
            Dim sParamValue As String = ""
            Dim sColumnName As String = ""
            Dim sOldText As String = ""
            Dim sNewText As String = ""
            Dim iStart, iEnd As Integer

            For Each entCriteria As DictionaryEntry In hstFilterCriteria
                ' Only keys with the LANTAVIA_ prefix are treated as report parameters. The other keys
                ' become WHERE or join filters elsewhere.
                If entCriteria.Key.ToString.StartsWith(_MELNEREX_LANTAVIAParamNamePrefix) Then
                    sParamName = "@" & entCriteria.Key
                    sColumnName = "[" & entCriteria.Key & "]"
                    sParamValue = CStr(entCriteria.Value)

                    Try
                        ' Report parameters are set too, so labels bound to them show the value;
                        ' the empty catch ignores errors here, such as a value that does not fit
                        ' the parameter's type.
                        If typForm._XtraReport.Parameters(entCriteria.Key.ToString) IsNot Nothing Then
                            typForm._XtraReport.Parameters(entCriteria.Key.ToString).Value = entCriteria.Value
                        End If
                    Catch ex As Exception
                    End Try

                    ' The value becomes a quoted SQL string with quotes doubled; for example,
                    ' O'Brien becomes 'O''Brien'.
                    sParamValue = "'" & Replace(sParamValue, "'", "''") & "'"

                    iStart = 1
                    Do While iStart > 0
                        ' Each "SET @LANTAVIA_x = ..." line is rewritten up to its line break. For
                        ' example, with LANTAVIA_DebtorID = 42 the line becomes "SET @LANTAVIA_DebtorID =
                        ' ('42')". The line must end with vbCrLf, and a match at position 0 is
                        ' never found because the search starts at index 1.
                        iStart = sQueryAndFilter.IndexOf("SET " & sParamName & " = ", iStart)
                        If iStart < 1 Then Exit Do
                        iEnd = sQueryAndFilter.IndexOf(vbCrLf, iStart) - 1
                        sOldText = sQueryAndFilter.Substring(iStart, iEnd - iStart + 1)
                        sNewText = "SET " & sParamName & " = (" & sParamValue & ")"
                        sQueryAndFilter = sQueryAndFilter.Replace(sOldText, sNewText)
                        iStart += 1
                    Loop

                    iStart = 1
                    Do While iStart > 0
                        ' Rewrites a select-list column from its preceding comma to its closing
                        ' bracket. For example, ", 0 AS [LANTAVIA_DebtorID]" becomes ", '42' AS
                        ' [LANTAVIA_DebtorID]". The column needs a comma before it, and String.Replace
                        ' changes every identical occurrence in the query.
                        iStart = sQueryAndFilter.IndexOf(" AS " & sColumnName, iStart)
                        If iStart < 1 Then Exit Do
                        If iStart > 0 Then
                            iStart = sQueryAndFilter.IndexOf("]", iStart) + 1
                            iEnd = sQueryAndFilter.Substring(0, iStart).LastIndexOf(",")
                            sOldText = sQueryAndFilter.Substring(iEnd, iStart - iEnd)
                            sNewText = ", " & sParamValue & " AS " & sColumnName
                            sQueryAndFilter = sQueryAndFilter.Replace(sOldText, sNewText)
                            iStart += 1
                        End If
                    Loop
                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sQueryAndFilter
    End Function

    ''' <summary>
    ''' Applied in list order, each to every occurrence. For example, A→B followed by B→C turns A
    ''' into C, because a later replacement sees earlier results.
    ''' </summary>
    Private Function BuildReportQuery_ReplaceValues(sReportQuery As String, lstReplacements As List(Of cls_MELNEREX_Replacement)) As String
        Try
            For Each typReplacement As cls_MELNEREX_Replacement In lstReplacements
                sReportQuery = sReportQuery.Replace(typReplacement.OldText, typReplacement.NewText)
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReportQuery
    End Function

    ''' <summary>
    ''' Returns the values of the chosen criteria key as strings for BuildNaturalOrderFilter. The
    ''' list is empty when only LANTAVIA_ keys are present.
    ''' </summary>
    Private Function GetListFromHashTable(hstFilterCriteria As Hashtable, Optional ByRef sKeyName As String = "") As List(Of String)
        Dim lstResult As New List(Of String)
        Try
            sKeyName = sKeyName.Trim
            For Each entCriteria As DictionaryEntry In hstFilterCriteria
                ' Takes the first non-LANTAVIA_ key, or only sKeyName when one is given, and reports
                ' the chosen key back through sKeyName. Hashtable order is not insertion order, so
                ' with several filter keys the chosen key is not predictable.
                If Not entCriteria.Key.ToString.StartsWith(_MELNEREX_LANTAVIAParamNamePrefix) AndAlso Not (sKeyName <> "" And entCriteria.Key.ToString <> sKeyName) Then
                    sKeyName = entCriteria.Key.ToString
                    ' A String, Long or Integer gives a one-item list.
                    If TypeOf entCriteria.Value Is String Or TypeOf entCriteria.Value Is Long Or TypeOf entCriteria.Value Is Integer Then
                        lstResult.Add(entCriteria.Value.ToString)
                    ElseIf TypeOf entCriteria.Value Is Dictionary(Of Long, String) Then
                        Dim dicValues As Dictionary(Of Long, String) = CType(entCriteria.Value, Dictionary(Of Long, String))
                        ' For a Dictionary, the Long keys are returned, not the string values.
                        lstResult.AddRange(dicValues.Select(Function(x) x.Key.ToString).ToList)
                    ElseIf TypeOf entCriteria.Value Is List(Of Long) Then
                        lstResult.AddRange(CType(entCriteria.Value, List(Of Long)).Select(Function(x) x.ToString).ToList)
                    ElseIf TypeOf entCriteria.Value Is List(Of String) Then
                        lstResult.AddRange(CType(entCriteria.Value, List(Of String)))
                    Else
                        clsCommonFunctions.DebugWriteline("Unmanaged type.... Will produce errors if lands here...")
                    End If
                    Exit For
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstResult
    End Function

    ''' <summary>
    ''' Joins every non-parameter criterion with AND into a WHERE clause. For example, CustomerID =
    ''' 5 and ID = List {3,4} give " WHERE CustomerID = 5" and "AND ID IN (3,4)" on separate lines,
    ''' in Hashtable order.
    ''' </summary>
    Private Function BuildFilterFromHashTable(hstFilterCriteria As Hashtable) As String
        Dim sResult As String = String.Empty
        Try
            Dim sbFilter As New StringBuilder
            Dim sbList As New StringBuilder

            For Each entCriteria As DictionaryEntry In hstFilterCriteria
                ' LANTAVIA_ parameters and PrinterSettings entries in the criteria are not used as
                ' filters.
                If Not entCriteria.Key.ToString.StartsWith(_MELNEREX_LANTAVIAParamNamePrefix) AndAlso Not entCriteria.Value.GetType = GetType(System.Drawing.Printing.PrinterSettings) Then
                    If sbFilter.Length > 0 Then sbFilter.Append(" AND ")
                    sbList.Clear()

                    If TypeOf entCriteria.Value Is Long Or TypeOf entCriteria.Value Is Double Or TypeOf entCriteria.Value Is Decimal Or TypeOf entCriteria.Value Is Integer Then
                        sbFilter.AppendLine(entCriteria.Key & " = " & entCriteria.Value)
                    ElseIf TypeOf entCriteria.Value Is String Then
                        sbFilter.AppendLine(entCriteria.Key & " = " & entCriteria.Value)
                    ElseIf TypeOf entCriteria.Value Is Dictionary(Of Long, String) Then
                        clsCommonFunctions.DebugWriteline("This is a Dictionary entry? Probably from Invoice Bulk Print....Construct an IN clause")
                        Dim dicValues As Dictionary(Of Long, String) = CType(entCriteria.Value, Dictionary(Of Long, String))
                        For Each kvpValue As KeyValuePair(Of Long, String) In dicValues
                            If sbList.Length > 0 Then sbList.Append(",")
                            sbList.Append(kvpValue.Key.ToString)
                        Next
                        sbFilter.AppendLine(entCriteria.Key & " IN (" & sbList.ToString & ") ")
                    ElseIf TypeOf entCriteria.Value Is List(Of Long) Then
                        For Each lValue As Long In CType(entCriteria.Value, List(Of Long))
                            If sbList.Length > 0 Then sbList.Append(",")
                            sbList.Append(lValue.ToString)
                        Next
                        sbFilter.AppendLine(entCriteria.Key & " IN (" & sbList.ToString & ") ")
                    ElseIf TypeOf entCriteria.Value Is List(Of String) Then
                        For Each sValue As String In CType(entCriteria.Value, List(Of String))
                            If sbList.Length > 0 Then sbList.Append(",")
                            sbList.Append(_typConnection.dbcConnector.Str2SQL(sValue))
                        Next
                        sbFilter.AppendLine(entCriteria.Key & " IN (" & sbList.ToString & ") ")
                    Else
                        clsCommonFunctions.DebugWriteline("Unmanaged type.... Will produce errors if lands here...")
                    End If
                End If
            Next

            ' An empty filter returns an empty string, so callers can always append the result.
            sResult = sbFilter.ToString
            If sResult <> "" Then sResult = " WHERE " & sResult

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Joins the select to an inline VALUES table that numbers the IDs in the order given. For
    ''' example, IDs 42 then 17 produce (0,42),(1,17) joined on _XYZID_, so NaturalDisplayOrder can
    ''' sort the rows as the caller listed them.
    ''' </summary>
    Private Function BuildNaturalOrderFilter(hstFilterCriteria As Hashtable, Optional sKeyFieldName As String = "") As String
        Dim sbFilter As New StringBuilder
        Dim lstValues As List(Of String)
        Dim lSequence As Long
        Dim sKeyField As String
        Try
            ' sKeyFieldName is passed ByRef, and GetListFromHashTable fills it with the key it
            ' chose, so the join column is that criteria key; "ID" is used only when no key was
            ' found.
            lstValues = GetListFromHashTable(hstFilterCriteria, sKeyFieldName)
            lSequence = 0
            sKeyField = sKeyFieldName
            If sKeyField = "" Then sKeyField = "ID"

            sbFilter.AppendLine("")
            sbFilter.Append(String.Format("INNER JOIN (VALUES "))
            For Each objValue As Object In lstValues
                If lSequence > 0 Then sbFilter.Append(String.Format(","))
                ' Values are written unquoted, so this ordering join fits numeric IDs.
                sbFilter.AppendLine(String.Format("({0},{1})", lSequence, objValue.ToString))
                lSequence += 1
            Next
            sbFilter.AppendLine(String.Format(") AS SQLQuerySequenceControl(NaturalDisplayOrder,_XYZID_) ON SQLQuerySequenceControl._XYZID_ = " & sKeyField))
            sbFilter.AppendLine("")

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sbFilter.ToString
    End Function

    Private Sub ConfirmReportOutputDestination()
        Try
            If _typConnection.chlHandler.SecurityObject Is Nothing OrElse Not _typConnection.chlHandler.SecurityObject.IsSuperUser Then Return
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Renders the configured next report through a nested instance and adds its pages after this
    ''' report's pages. Returns True only when pages were added.
    ''' </summary>
    Private Function AppendNextReport(ByRef rptThisReport As XtraReport) As Boolean
        Dim bResult As Boolean = False
        Try
            ' Inside a nested instance, its own report becomes ReportObject so the parent can read
            ' the rendered pages.
            If IsAppendedReport() Then ReportObject = rptThisReport

            If _lNextReportItemID <= 0 And _typForm.NextFormID = 0 Then Return bResult

            Dim eNextReportItem As enumLANTAVIAFormsReportItem
            ' A form-level NextFormID wins and reprints the same item on that form; the report
            ' then needs data unless AlwaysPrintNextForm is No... specifically, MustHaveData is
            ' set when AlwaysPrintNextForm equals No. Otherwise the configured next item's
            ' parameter ID is mapped back to its enum.
            If _typForm.NextFormID > 0 Then
                eNextReportItem = ReportItem
                _bNextReportMustHaveData = _typForm.AlwaysPrintNextForm = YesNoType.No
            Else
                eNextReportItem = CType(CInt(clsParamVar.GetValue(_typConnection, "LANTAVIA_FORMS_REPORT_ITEM", ReturnTypes.ID, _lNextReportItemID, ReturnTypes.NumField1, False, False)), enumLANTAVIAFormsReportItem)
            End If

            ' The nested instance carries the AppendedReport flag. It therefore skips the file
            ' requirement, renders without output and can itself chain a further report.
            Using typNextReport As New clsLANTAVIAForms(_typConnection, eNextReportItem, enumLANTAVIAFormsOutputDestination.AppendedReport Or ReportDestination, _typForm.NextFormID)
                typNextReport.ReportFormat = ReportFormat
                typNextReport.ReportDestination = enumLANTAVIAFormsOutputDestination.AppendedReport Or ReportDestination
                typNextReport.MustHaveData = _bNextReportMustHaveData
                typNextReport.PrinterSettings = PrinterSettings
                typNextReport.ReportFilename = ReportFilename
                typNextReport.Criteria = Criteria

                If typNextReport.Print() Then
                    Dim psNextReport As PrintingSystemBase
                    ' The pages are cloned into a separate printing system before the nested form
                    ' is disposed at the end of this block.
                    psNextReport = ClonePrintingSystem(typNextReport.ReportObject.PrintingSystem)
                    rptThisReport.PrintingSystem.ContinuousPageNumbering = True
                    rptThisReport.Pages.AddRange(psNextReport.Pages)
                    rptThisReport.PrintingSystem.ContinuousPageNumbering = True
                    bResult = True
                End If

                ' The nested form is released here, because an appended report returns before any
                ' preview close handler could release it.
                typNextReport._typForm.Dispose(_typConnection, True)
            End Using

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Copies a rendered document by saving it to memory and loading it into a new
    ''' PrintingSystemBase.
    ''' </summary>
    Private Function ClonePrintingSystem(ByRef psIncoming As PrintingSystemBase) As PrintingSystemBase
        Dim psResult As PrintingSystemBase = Nothing
        Try
            Using msDocument As New MemoryStream
                psIncoming.SaveDocument(msDocument)
                ' The stream must be rewound to the start after saving, or LoadDocument would read
                ' from the end.
                msDocument.Position = 0
                psResult = New PrintingSystemBase
                psResult.LoadDocument(msDocument)
            End Using
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return psResult
    End Function

    ''' <summary>
    ''' True when the AppendedReport flag is set, whatever output bit accompanies it.
    ''' </summary>
    Private Function IsAppendedReport() As Boolean
        Dim bResult As Boolean = False
        Try
            If ReportDestination.HasFlag(enumLANTAVIAFormsOutputDestination.AppendedReport) Then
                bResult = True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Returns True when the query returned rows. A query error is reported and cleared, and the
    ''' method then returns False.
    ''' </summary>
    Private Function InterrogateData(sQuery As String) As Boolean
        Dim bResult As Boolean = False
        Try
            ' A positive earlier check, made by an earlier copy or by an override, is reused
            ' without running the query again.
            If _bAlreadyInterrogatedData Then Return True

            Dim dsData As DataSet = _typConnection.dbcConnector.GetDataSet(sQuery)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    _typConnection.dbcConnector.ClearErrorException()
                Case TrueFalseErrorType.True
                    Return bResult
                Case TrueFalseErrorType.False
                    bResult = dsData.Tables(0).Rows.Count > 0
                    ' A NumberOfCopiesForPrinter column in the first row sets the printer copy
                    ' count for this job.
                    If bResult And dsData.Tables(0).Columns.Contains("NumberOfCopiesForPrinter") Then
                        _lNumberOfCopiesForPrinter = CLng(dsData.Tables(0).Rows(0)("NumberOfCopiesForPrinter"))
                    End If
                    _bAlreadyInterrogatedData = bResult
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Prints matching documents on an alternative form configured for this item and leaves the
    ''' rest of the criteria for the main form. Returns True when the override printed.
    ''' </summary>
    Private Function ProcessConfiguredOverrides(typCopy As CopyDetail, ByRef hstFilterCriteria As Hashtable) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim bCheckData As Boolean = True
            Dim lstFieldNames As New List(Of String)
            Dim hstOverrideCriteria As New Hashtable

            ' Maps the enum to its item parameter ID; only an active override row for that ID
            ' applies.
            Dim lReportItemID As Long = CLng(clsParamVar.GetValue(_typConnection, "LANTAVIA_FORMS_REPORT_ITEM", ReturnTypes.NumField1, ReportItem, ReturnTypes.ID, False, False))
            Dim typOverride As cls_MELNEREX_FormsOverride = clsMELNEREX_FormsOverride.GetMELNEREX_FormsOverride(" WHERE Active = 1 AND ReportItemID = " & lReportItemID, _typConnection)
            If typOverride Is Nothing OrElse typOverride.ID = 0 Then Return bResult

            ' NumField2 of the MELNEREX_FORM_OVERRIDE row gives the field count, and TextField2
            ' gives the comma-separated field names to compare.
            Dim lOverrideFieldCount As Long = CLng(Val(clsParamVar.GetValue(_typConnection, "MELNEREX_FORM_OVERRIDE", ReturnTypes.ID, typOverride.OverrideID, ReturnTypes.NumField2, False, False)))

            ' When TextField1 is not blank the field list stays empty, so the data check below
            ' finds no field column and nothing is overridden.
            If clsParamVar.GetValue(_typConnection, "MELNEREX_FORM_OVERRIDE", ReturnTypes.ID, typOverride.OverrideID, ReturnTypes.TextField1, False, False).Trim = "" Then
                If lOverrideFieldCount > 0 Then
                    Dim sFieldNames As String = clsParamVar.GetValue(_typConnection, "MELNEREX_FORM_OVERRIDE", ReturnTypes.ID, typOverride.OverrideID, ReturnTypes.TextField2, False, False)
                    If sFieldNames.Trim = "" Then Return bResult

                    lstFieldNames = sFieldNames.Split(",").Select(Function(x) x.Trim).ToList
                    For Each sFieldName As String In lstFieldNames
                        If Criteria.ContainsKey(sFieldName) Then
                            Dim lCriteriaValue As Long = CLng(Criteria(sFieldName))
                            ' For example, with ReferenceID 9 and criteria DepotID = 9, the whole
                            ' criteria table prints on the override form, and this copy's table is
                            ' then set to Nothing so the main form prints nothing.
                            If typOverride.ReferenceID = lCriteriaValue Then
                                bResult = True
                            End If
                            ' A field found in the criteria decides the override directly, and the
                            ' data query below is skipped.
                            bCheckData = False
                        End If
                    Next
                Else
                    Return bResult
                End If
            End If

            ' No field was in the criteria, so the override is decided row by row from the query
            ' result.
            If bCheckData Then
                If _typForm Is Nothing OrElse _typReportFormat.MELNEREXFormID <> _typForm.ID Then
                    _typForm = _dbMELNEREXForm.GetMELNEREX_Form(_typReportFormat.MELNEREXFormID)
                End If

                Dim bHasData As Boolean
                ' The query uses the class Criteria, not this copy's table, and has no row limit.
                Dim dsData As DataSet = _typConnection.dbcConnector.GetDataSet(BuildReportFilterQuery(_typForm, Criteria, Replacements))
                Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsData)
                    Case TrueFalseErrorType.Error
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        _typConnection.dbcConnector.ClearErrorException()

                    Case TrueFalseErrorType.True
                        Return bResult

                    Case TrueFalseErrorType.False
                        bHasData = dsData.Tables(0).Rows.Count > 0
                        If bHasData And dsData.Tables(0).Columns.Contains("NumberOfCopiesForPrinter") Then
                            _lNumberOfCopiesForPrinter = CLng(dsData.Tables(0).Rows(0)("NumberOfCopiesForPrinter"))
                        End If

                        For Each sFieldName As String In lstFieldNames
                            If bHasData And dsData.Tables(0).Columns.Contains(sFieldName) Then
                                Dim lstOverrideIDs As New List(Of Long)
                                For Each drRow As DataRow In dsData.Tables(0).Rows
                                    Dim lFieldValue As Long = CLng(drRow(sFieldName))
                                    If typOverride.ReferenceID = lFieldValue Then
                                        ' The document ID is read from the result column named by
                                        ' this copy's first criteria key, so that key must also be
                                        ' a column of the query.
                                        If Not lstOverrideIDs.Contains(CLng(drRow(hstFilterCriteria.Keys.Cast(Of Object).ElementAtOrDefault(0)))) Then
                                            lstOverrideIDs.Add(CLng(drRow(hstFilterCriteria.Keys.Cast(Of Object).ElementAtOrDefault(0))))
                                        End If
                                        bResult = True
                                    End If
                                Next
                                ' Only the first field name that exists as a column is used,
                                ' because of the Exit For below.
                                hstOverrideCriteria.Add(hstFilterCriteria.Keys.Cast(Of Object).ElementAtOrDefault(0), lstOverrideIDs)
                                Exit For
                            End If
                        Next

                        ' Records whether rows exist, so the main print's InterrogateData can skip
                        ' its own query.
                        _bAlreadyInterrogatedData = bHasData
                End Select
            End If

            If bResult Then
                ' The form ID is swapped only for the override print and restored afterwards, so
                ' the remaining IDs print on the configured form.
                Dim lOriginalFormID As Long = _typReportFormat.MELNEREXFormID
                _typReportFormat.MELNEREXFormID = typOverride.MELNEREXFormID
                If Not bCheckData Then hstOverrideCriteria = hstFilterCriteria
                bResult = PrintLANTAVIAFormsReport(hstOverrideCriteria, typCopy, Replacements)
                If bCheckData Then
                    RemoveHastTableValues(hstFilterCriteria, hstOverrideCriteria)
                Else
                    ' Nothing tells PrintLANTAVIAFormsReport that this copy has nothing left to
                    ' print, and it then returns True without output.
                    hstFilterCriteria = Nothing
                End If
                _typReportFormat.MELNEREXFormID = lOriginalFormID
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Removes the IDs already printed from the master criteria. For example, a master ID list
    ''' {1,2,3} with {2} to remove becomes {1,3}.
    ''' </summary>
    Private Function RemoveHastTableValues(ByRef hstMaster As Hashtable, ByRef hstToRemove As Hashtable) As Object
        Try
            Dim lstKeysToRemove As New List(Of Object)

            For Each entRemove As DictionaryEntry In hstToRemove
                If TypeOf hstMaster(entRemove.Key) Is List(Of Long) Then
                    Dim lstMasterLong As List(Of Long) = CType(hstMaster(entRemove.Key), List(Of Long))
                    Dim lstRemoveLong As List(Of Long) = CType(entRemove.Value, List(Of Long))
                    For iIndex As Integer = lstMasterLong.Count - 1 To 0 Step -1
                        If lstRemoveLong.Contains(lstMasterLong(iIndex)) Then
                            lstMasterLong.RemoveAt(iIndex)
                        End If
                    Next
                ElseIf TypeOf hstMaster(entRemove.Key) Is List(Of Integer) Then
                    Dim lstMasterInt As List(Of Integer) = CType(hstMaster(entRemove.Key), List(Of Integer))
                    Dim lstRemoveInt As List(Of Integer) = CType(entRemove.Value, List(Of Integer))
                    For iIndex As Integer = lstMasterInt.Count - 1 To 0 Step -1
                        If lstRemoveInt.Contains(lstMasterInt(iIndex)) Then
                            lstMasterInt.RemoveAt(iIndex)
                        End If
                    Next
                ElseIf TypeOf hstMaster(entRemove.Key) Is Long AndAlso CType(entRemove.Value, List(Of Long)).Contains(CLng(hstMaster(entRemove.Key))) Then
                    ' A single Long master value found in the removal list drops the whole key,
                    ' because nothing of it is left to print.
                    lstKeysToRemove.Add(entRemove.Key)
                End If
            Next

            For Each objKey As Object In lstKeysToRemove
                hstMaster.Remove(objKey)
            Next

            ' An empty table becomes Nothing through the ByRef parameter, so the main print for
            ' this copy outputs nothing.
            If hstMaster.Count = 0 Then hstMaster = Nothing

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    Private Sub PreviewForm_FormClosed(sender As Object, e As FormClosedEventArgs)
        Try
            ' The form is disposed when the preview window closes, because a non-modal preview
            ' outlives PrintLANTAVIAFormsReport.
            If CType(sender, DevExpress.XtraPrinting.Preview.PrintPreviewFormEx) IsNot Nothing AndAlso _typForm IsNot Nothing AndAlso _typForm._XtraReport IsNot Nothing Then
                _typForm.Dispose(_typConnection, True)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Same as PreviewForm_FormClosed, but for the ribbon preview window; SetPrintToolPreviewForm
    ''' attaches both handlers.
    ''' </summary>
    Private Sub PreviewRibbonForm_FormClosed(sender As Object, e As FormClosedEventArgs)
        Try
            If CType(sender, DevExpress.XtraPrinting.Preview.PrintPreviewRibbonFormEx) IsNot Nothing AndAlso _typForm IsNot Nothing AndAlso _typForm._XtraReport IsNot Nothing Then
                _typForm.Dispose(_typConnection, True)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Nested Classes"
    ''' <summary>
    ''' The text for one printed copy. CopyWatermark drives SetWatermarkDefaults, and the copy is
    ''' passed to GetSQL_PrintInfo for the Print Info table. Clone is a member-wise copy of both
    ''' strings.
    ''' </summary>
    Public Class CopyDetail
        Implements ICloneable

        Public CopyHeader As String = String.Empty
        Public CopyWatermark As String = String.Empty

        Public Function Clone() As Object Implements ICloneable.Clone
            Return MemberwiseClone()
        End Function
    End Class

    ''' <summary>
    ''' Holds the values a single print needs: the item, its criteria table and an optional form ID,
    ''' matching the outer class's constructor argument and properties.
    ''' </summary>
    Public Class BatchItem
        Public ReportItem As enumLANTAVIAFormsReportItem
        Public Criteria As New Hashtable
        Public PrintFormID As Long
    End Class

    ''' <summary>
    ''' Output settings that can apply to several BatchItem entries: destination, PDF folder,
    ''' printer settings and legacy arguments.
    ''' </summary>
    Public Class BatchVariables
        Public BatchItems As New List(Of BatchItem)
        Public OutputDestination As enumLANTAVIAFormsOutputDestination
        Public PDFOutputFolder As String = ""
        Public PrinterSettings As PrinterSettings
        Public LegacyArguments() As Object

        ''' <summary>
        ''' Takes the connection as a parameter because this nested class has no connection of its
        ''' own for error reporting.
        ''' </summary>
        Public Sub SetLegacyArguments(typConnection As IConnectionVars, ParamArray anyArgs() As Object)
            Try
                LegacyArguments = anyArgs
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class
#End Region

End Class
