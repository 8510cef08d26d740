' Builds a paged pallet load report from text templates stored as parameters and sends it to a
' preview, a PDF file or a printer. A private constructor gathers the load, its customer, the user
' who entered it and its lines. It also refreshes a class-wide cache of templates keyed by section
' name. PrintDocument asks GetHeader, GetLines and GetFooter for section text, each of which gets
' its template and height through GetReportXML, and stacks them into pages until every line is
' placed. The line counter and page buffer are instance state carried from page to page, while the
' template cache, its language and its timestamp are shared by all instances.
Imports LANTAVIA.Interfaces
Imports System.Text
Imports System.Drawing.Printing
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports System.Web

Public Class clsPalletLoadPrint
    Implements IDisposable

#Region "Class Variables"

    ''' <summary>
    ''' Usable page height, in the same units as the section heights read from the template
    ''' parameters; header, footer and lines are all fitted against it.
    ''' </summary>
    Private _decPageHeight As Double = 297
    Private _stbCurrentPage As New StringBuilder
    Private _sPages() As String
    Private _iPageNumber As Integer
    ''' <summary>
    ''' Index into _dtvPalletLines of the next line to print; it is not reset between pages, so each
    ''' new page resumes where the previous one stopped.
    ''' </summary>
    Private _iPackageCounter As Integer
    Private _bLineContinued As Boolean
    ''' <summary>
    ''' Set by GetLines when a line did not fit, which makes PrintDocument start another page.
    ''' </summary>
    Private _bMoreToCome As Boolean
    ''' <summary>
    ''' Raised by PrintDocument when the output step reports an error or throws;
    ''' PrintPalletLoadToPDF reads it to decide success.
    ''' </summary>
    Private _bOutputFailed As Boolean
    Private Shared _bReprinted As Boolean
    Private _iCurrPageHeight As Integer
    Private _typPalletLoad As LANTAVIA.Entities.cls_WMS_PalletLoad
    Private _dtvPalletLines As DataView
    Private _typDebtor As LANTAVIA.Entities.cls_Debtor
    Private _typDespUser As LANTAVIA.Entities.cls_User
    ''' <summary>
    ''' Images found in the finished pages, filled by clsPrinting.GetPrintingImages and handed to
    ''' the preview component along with the pages.
    ''' </summary>
    Private _hstImages As New Hashtable
    ''' <summary>
    ''' Template cache shared by all instances, keyed by parameter code; _lLastLanguageID and
    ''' _dteLastUpdated record the language and newest LastUpdated it was loaded with, so the
    ''' constructor can tell when to reload.
    ''' </summary>
    Private Shared _hstPrintFormats As Hashtable
    Private Shared _lLastLanguageID As Long
    Private Shared _dteLastUpdated As DateTime

#End Region

#Region "Methods"

    ''' <summary>
    ''' Loads the pallet load when it is not supplied and prints it. With no printer settings the
    ''' pages open in a preview, and with settings they go straight to that printer because no PDF
    ''' path is passed. Errors are reported through the connection's handler rather than thrown.
    ''' </summary>
    Public Shared Sub PrintPalletLoad(lPalletLoad As Long, _
                          typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                          Optional ByVal typPalletLoad As LANTAVIA.Entities.cls_WMS_PalletLoad = Nothing, _
                          Optional ByVal pstPrinterSettings As PrinterSettings = Nothing)
        Try
            If typPalletLoad Is Nothing Then
                typPalletLoad = clsPalletLoad.GetWMS_PalletLoad(lPalletLoad, typConnection)
            End If
            ' Setup the report class to print the pallet load
            Dim typPalletLoadPrint As New clsPalletLoadPrint(typPalletLoad, typConnection)
            typPalletLoadPrint.PrintDocument(True, typConnection, pstPrinterSettings, "")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Builds its own instance for the given load, so it can be called on one made with the empty
    ''' constructor; returns False unless pages were produced and written without error.
    ''' </summary>
    Public Function PrintPalletLoadToPDF(ByVal lPalletLoadID As Long, _
                       sPdfOutputFolder As String, _
                       sFilename As String, _
                       typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                       Optional ByVal typPalletLoad As LANTAVIA.Entities.cls_WMS_PalletLoad = Nothing) As Boolean
        Dim typPrint As clsPalletLoadPrint
        Try
            If typPalletLoad Is Nothing Then
                typPalletLoad = clsPalletLoad.GetWMS_PalletLoad(lPalletLoadID, typConnection)
            End If

            typPrint = New clsPalletLoadPrint(typPalletLoad, typConnection)
            ' Folder and file name are joined as given, so the folder must end with a path
            ' separator. Success means at least one page was built and the output raised no error.
            If typPrint.PrintDocument(False, typConnection, Nothing, sPdfOutputFolder & sFilename).Length > 0 AndAlso Not typPrint._bOutputFailed Then
                PrintPalletLoadToPDF = True
            End If
            typPrint.Dispose()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#Region "Load Data"

    ''' <summary>
    ''' Reads every row of the named parameter into a table keyed by its Code column; a repeated
    ''' code keeps the later row. The newest LastUpdated is written back through dteLastUpdated only
    ''' when rows exist, so an empty result keeps the old stamp and returns an empty table. The
    ''' current language ID is written back whenever no exception occurs.
    ''' </summary>
    Private Function LoadPrintFormat(ByVal sParamName As String, ByRef dteLastUpdated As DateTime, ByRef lCurrentLanguageID As Long, typConnection As IConnectionVars) As Hashtable
        Try
            LoadPrintFormat = New Hashtable
            Dim dstParams As DataSet
            Dim iIndex As Integer
            Dim typParam As LANTAVIA.Entities.cls_Param

            dstParams = typConnection.prmParameters.GetParamDataset(sParamName, True, False)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstParams)
                Case TrueFalseErrorType.False
                    LoadPrintFormat = New Hashtable
                    For iIndex = 0 To dstParams.Tables(0).Rows.Count - 1
                        typParam = typConnection.prmParameters.PopulateParam(dstParams, iIndex)
                        LoadPrintFormat.Item(dstParams.Tables(0).Rows(iIndex)("Code")) = typParam
                    Next

                    ' Sorting a view by LastUpdated descending puts the most recent change in row
                    ' 0, which becomes the stamp that IsUpdatedSince checks on later
                    ' constructions.
                    Dim dtvView As New DataView(dstParams.Tables(0))
                    dtvView.Sort = "LastUpdated DESC"
                    dteLastUpdated = dtvView(0)("LastUpdated")

                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
            lCurrentLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#End Region

#Region "Print Procedures"

#Region "Basic Procedures"

    ''' <summary>
    ''' Gathers everything the section makers read before any text is built; PrintDocument relies on
    ''' these fields being set.
    ''' </summary>
    Private Sub New(ByVal typPalletLoad As LANTAVIA.Entities.cls_WMS_PalletLoad, ByVal typConnection As IConnectionVars)
        Try

            _typPalletLoad = typPalletLoad
            _typDebtor = clsDebtor.GetDebtor(_typPalletLoad.CustomerID, typConnection, True, False)
            _typDespUser = clsUser.GetUser(_typPalletLoad.EnteredByID, typConnection)
            _dtvPalletLines = _
                clsPalletLoadLine.GetPalletLoadLinesView(_typPalletLoad.ID, typConnection)

            ' Reloads the shared templates when none are cached or the language has changed, and
            ' otherwise only when the parameter was updated after the cached stamp. Both reload
            ' paths refresh the stamp and the language ID.
            If _hstPrintFormats Is Nothing Or _lLastLanguageID <> Mod_GlobalVariables.sysInfo.CurrentLanguageID Then
                _hstPrintFormats = LoadPrintFormat("PALLET_LOAD_PRINT_FORMAT", _dteLastUpdated, _lLastLanguageID, typConnection)
            Else
                If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "PALLET_LOAD_PRINT_FORMAT", typConnection) Then
                    _hstPrintFormats = LoadPrintFormat("PALLET_LOAD_PRINT_FORMAT", _dteLastUpdated, _lLastLanguageID, typConnection)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves every load field empty; PrintDocument needs the data the private constructor loads,
    ''' while PrintPalletLoadToPDF creates its own fully loaded instance.
    ''' </summary>
    Public Sub New()
    End Sub


    ''' <summary>
    ''' Lays out all pages, fills in page numbers, gathers images and sends the result to one
    ''' output. The pages go to a preview when bPreview is set and no printer settings are given,
    ''' otherwise to a PDF when sPDFPath is not empty, otherwise to the printer when settings exist;
    ''' with none of these nothing is output. The page array is returned even after a failure.
    ''' </summary>
    Public Function PrintDocument(ByVal bPreview As Boolean, _
                                  typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                     Optional ByVal pstPrinterSettings As PrinterSettings = Nothing, _
                                     Optional ByVal sPDFPath As String = "") As String()
        Dim iPackagesHeight As Integer
        Dim iPackageFooterHeight As Integer
        Dim iHeaderHeight As Integer
        Try
            Dim sCurrentHeader As String = ""

            _sPages = New String() {} 'reset number of pages


            'GET HEADER
            sCurrentHeader = GetHeader(iHeaderHeight, typConnection)

            'GET PACKAGE FOOTER
            GetFooter(iPackageFooterHeight, typConnection)

            ' GetFooter was called above only to learn the footer height, so each page can reserve
            ' room for it before lines are placed. Starting with this flag set runs the loop at
            ' least once, so an empty load still yields one page holding header and footer.
            _bMoreToCome = True

            While _bMoreToCome
                _bMoreToCome = False
                ' From the second pass on, the page built in the previous pass is moved into
                ' _sPages and a fresh buffer is started at height zero.
                If _iPageNumber > 0 Then
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New StringBuilder
                    _iCurrPageHeight = 0
                End If

                _iPageNumber += 1

                _stbCurrentPage.Append(sCurrentHeader)
                _iCurrPageHeight += iHeaderHeight

                iPackagesHeight = 0
                ' Space for lines is what remains below the header after reserving the footer.
                ' Example: header 40, footer 20 and line height 10 leave 297 - 40 - 20 = 237, so
                ' 23 lines fit (230) and the 24th sets _bMoreToCome.
                _stbCurrentPage.Append(GetLines(_decPageHeight - _iCurrPageHeight - iPackageFooterHeight, iPackagesHeight, typConnection))
                _iCurrPageHeight += iPackagesHeight
                iPackagesHeight = 0

                _stbCurrentPage.Append(GetFooter(iPackageFooterHeight, typConnection))

            End While

            ' The last page is stored after the loop, since the loop only stores a page when it
            ' starts the next one.
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            Dim i As Integer
            ' Page numbers need the total count, so %PageNo% is replaced only once all pages
            ' exist; with three pages the second page reads "2 / 3".
            For i = 0 To _sPages.Length - 1
                _stbCurrentPage = New StringBuilder(_sPages(i))
                _stbCurrentPage.Replace("%PageNo%", CStr(i + 1) & " / " & CStr(_sPages.Length))
                _sPages(i) = _stbCurrentPage.ToString
                'Get Barcode Images from each completed page
                clsPrinting.GetPrintingImages(_sPages(i), _hstImages, typConnection)
            Next

            Dim prvPreview As New Print_Preview.PrintPreview(False)
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                prvPreview.EditingMode = True
            End If
            If typConnection.chlHandler.SuppressMessages Then
                Print_Preview.PrintPreview.SuppressErrors = True
            End If

            If bPreview And pstPrinterSettings Is Nothing Then
                prvPreview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            ElseIf sPDFPath <> "" Then
                prvPreview.PrintToPDF(sPDFPath, _sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            Else
                If pstPrinterSettings IsNot Nothing Then
                    prvPreview.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstPrinterSettings, _hstImages)
                End If
            End If
            ' The preview component reports errors through a shared property. It is cleared after
            ' being reported so a later print does not see the same error again.
            If Print_Preview.PrintPreview.ErrorException IsNot Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
                _bOutputFailed = True

                Print_Preview.PrintPreview.ErrorException = Nothing

            End If
        Catch ex As Exception
            _bOutputFailed = True
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return _sPages
    End Function


#End Region

#Region "Section Makers"

    ''' <summary>
    ''' Fills the DocumentHeader template with load, customer and entering-user details and passes
    ''' the header height back through iSectionHeight. Text values are HTML-encoded so characters
    ''' such as &lt; and &amp; stay literal in the template, while the pallet count and entry date
    ''' go through the connection's number and date formatters.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bIsPackingSlip As Boolean = False) As String
        Try
            Dim stbHeader As New StringBuilder

            stbHeader.Append(GetReportXML("DocumentHeader", iSectionHeight, typConnection))
            stbHeader.Replace("%LoadNo%", System.Web.HttpUtility.HtmlEncode(_typPalletLoad.LoadNo))
            stbHeader.Replace("%CustCode%", System.Web.HttpUtility.HtmlEncode(_typDebtor.DebtorNo))
            stbHeader.Replace("%CustName%", System.Web.HttpUtility.HtmlEncode(_typDebtor.DebtorName))
            stbHeader.Replace("%NumPallets%", typConnection.mlpProcessor.FormatNumber(_typPalletLoad.NumPallets, "Integer"))
            stbHeader.Replace("%EnteredByUser%", System.Web.HttpUtility.HtmlEncode(_typDespUser.Username))
            stbHeader.Replace("%EnteredByUserName%", System.Web.HttpUtility.HtmlEncode(_typDespUser.Name))
            stbHeader.Replace("%WhenEntered%", typConnection.mlpProcessor.FormatDate(_typPalletLoad.EnteredDate, "DATE_AndTime"))

            GetHeader = stbHeader.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the DocumentFooter template unchanged and passes its height back through
    ''' iSectionHeight.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bIsPackingSlip As Boolean = False) As String
        Try
            Dim stbFooter As New StringBuilder
            Dim sReportText As String = ""

            sReportText = GetReportXML("DocumentFooter", iSectionHeight, typConnection)

            stbFooter.Append(sReportText)

            GetFooter = stbFooter.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Appends one filled PalletLine template per line, starting at _iPackageCounter, until the
    ''' next line would exceed iAvailable. Each height is added to iSectionHeight, which the caller
    ''' zeroes first, and each line is placed at a running Y position that starts below the header.
    ''' An empty view returns an empty string.
    ''' </summary>
    Private Function GetLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Try
            Dim stbLines As New StringBuilder
            Dim strLines As String = ""
            Dim iLineHeight As Integer
            Dim iHeaderTop As Integer = _iCurrPageHeight
            Dim decQuantity As Decimal
            Dim iFirstLine As Integer = _iPackageCounter

            strLines = GetReportXML("PalletLine", iLineHeight, typConnection)

            For _iPackageCounter = _iPackageCounter To _dtvPalletLines.Count - 1
                'Calculate space available
                If iAvailable < iLineHeight AndAlso _iPackageCounter > iFirstLine Then
                    _bMoreToCome = True
                    Exit For
                Else


                    'Set up text to print

                    stbLines.Append(strLines)

                    ' The Replace calls below act on the whole builder, but earlier lines already
                    ' had their placeholders replaced, so only the newly appended copy changes.
                    clsCommonFunctions.SetXMLPosition(stbLines, "%LineYPlus%", iHeaderTop, typConnection)

                    With _dtvPalletLines(_iPackageCounter)
                        ' A null quantity prints as zero.
                        If IsDBNull(.Item("Quantity")) Then
                            decQuantity = 0
                        Else
                            decQuantity = .Item("Quantity")
                        End If

                        stbLines.Replace("%PalletNo%", System.Web.HttpUtility.HtmlEncode(.Item("PalletNo").ToString))
                        stbLines.Replace("%ProductCode%", System.Web.HttpUtility.HtmlEncode(.Item("ProductCode").ToString))
                        stbLines.Replace("%ProductDesc%", System.Web.HttpUtility.HtmlEncode(.Item("ProductDesc").ToString))
                        stbLines.Replace("%UOMCode%", System.Web.HttpUtility.HtmlEncode(.Item("UOMCode").ToString))
                        stbLines.Replace("%Quantity%", typConnection.mlpProcessor.FormatNumber(decQuantity, "Decimal"))
                        ' Dates are converted with ToString and not HTML-encoded; a null value
                        ' gives an empty string.
                        stbLines.Replace("%UseByDate%", .Item("UseByDate").ToString)
                        stbLines.Replace("%MfgDate%", .Item("MfgDate").ToString)
                    End With

                    'Increment AMOUNTS
                    iSectionHeight += iLineHeight
                    ' Moves the Y position down by one line height so the next line sits below
                    ' this one.
                    iHeaderTop += iLineHeight
                    iAvailable -= iLineHeight
                End If
            Next
            GetLines = stbLines.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Looks up a section template in the shared cache: TextField4 holds the text, NumField1 the
    ''' section height and NumField2 a page height that no caller here asks for. A missing name
    ''' returns Nothing and leaves the heights unchanged.
    ''' </summary>
    Private Function GetReportXML(sReportName As String, ByRef iSectionHeight As Integer, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByRef iPageHeight As Integer = 0) As String
        Try
            Dim typParam As LANTAVIA.Entities.cls_Param = _hstPrintFormats(sReportName)
            If Not typParam Is Nothing Then
                GetReportXML = typParam.TextField4
                iSectionHeight = typParam.NumField1
                iPageHeight = typParam.NumField2
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#End Region

#Region "IDisposable Support"
    ' To detect redundant calls
    Private disposedValue As Boolean = False

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' The template cache is shared, so disposing any instance forces the next constructor
            ' to reload it from the parameters.
            _hstPrintFormats = Nothing
            _typPalletLoad = Nothing
            If _dtvPalletLines IsNot Nothing Then
                _dtvPalletLines.Dispose()
            End If
            _typDespUser = Nothing
            _typDebtor = Nothing
            _stbCurrentPage = Nothing
            _sPages = Nothing
            _hstImages = Nothing
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
