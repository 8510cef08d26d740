' Builds a printable package sheet for one or more warehouse packages, with one page per package,
' and shows it in a print preview. The constructor loads each package and makes sure the shared
' format cache is current. PrintDocument then assembles each page from the header, line and footer
' templates that GetReportXML serves from that cache, filling in their placeholders. Each template
' carries its own height, which the builders hand back through ByRef arguments so the page builder
' can total it against the page height. Page numbers are filled in only after all pages exist, and
' the pages and barcode images then go to the preview.
Option Strict On
Option Explicit On

Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports System.Text

''' <summary>
''' Instances are created only through the shared PrintPackages and PrintPackage methods because the
''' constructor is private. Each instance holds the state of one print run, while the format cache
''' is shared by all instances.
''' </summary>
Public Class clsPackageSheetPrint
    ''' <summary>
    ''' Page height budget: header, line and footer heights are subtracted from it to decide how
    ''' many package lines fit on a page.
    ''' </summary>
    Private Const dPageHeight As Double = 297
    Private Const dPageWidth As Double = 210

    ''' <summary>
    ''' Collects the markup of the page being built. It is moved into _sPages and replaced by a
    ''' fresh builder whenever a new page starts.
    ''' </summary>
    Private _stbCurrentPage As New StringBuilder
    ''' <summary>
    ''' Finished pages, one per package, grown one slot at a time with ReDim Preserve.
    ''' </summary>
    Private _sPages As String()
    Private _iPageNumber As Integer
    ''' <summary>
    ''' Height of the footer template, read once before the page loop so that space can be reserved
    ''' on every page.
    ''' </summary>
    Private _iFooterHeight As Integer
    ''' <summary>
    ''' Index of the package being printed. It doubles as the loop variable in PrintDocument and is
    ''' how GetHeader and GetPackageLines find their package.
    ''' </summary>
    Private _iPackageCounter As Integer
    ''' <summary>
    ''' Set by GetPackageLines when a line did not fit. While it is set, the lines footer is not
    ''' appended.
    ''' </summary>
    Private _bMoreToCome As Boolean
    Private _bFailed As Boolean
    ''' <summary>
    ''' Running height used on the current page, reset to 0 when a page is closed.
    ''' </summary>
    Private _iCurrPageHeight As Integer
    ''' <summary>
    ''' Images handed to the preview, keyed BARCODE plus the package index.
    ''' </summary>
    Private _hstImages As New Hashtable

    Private _lstPackages As New List(Of cls_WMS_Package)

    ''' <summary>
    ''' Format templates keyed by their Code and shared across all print runs. Together with the
    ''' language ID and the newest LastUpdated value below, it decides when LoadFormats must run
    ''' again.
    ''' </summary>
    Private Shared _hstFormats As Hashtable
    Private Shared _lLastLanguageID As Long
    Private Shared _dteLastUpdated As Date

    'populate the object and call the print method
    Public Shared Sub PrintPackages(ByVal lstPackages As List(Of Long), ByVal bAlreadyDespatched As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal bPrintToPrinter As Boolean = False, Optional ByVal sPrinterName As String = "", Optional ByVal bSuppressErrors As Boolean = False)
        Try
            ' Failures are only reported through the error handler; unlike PrintPackage, this
            ' gives the caller no result.
            Dim printing As New clsPackageSheetPrint(lstPackages, typConnection)
            printing.PrintDocument(typConnection, bPrintToPrinter, sPrinterName, bSuppressErrors)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the single ID in a list and runs the same steps as PrintPackages. It returns True only
    ''' when neither the constructor nor PrintDocument set _bFailed; errors caught inside the helper
    ''' methods are only reported and do not change the result.
    ''' </summary>
    Public Shared Function PrintPackage(ByVal lPackageID As Long, ByVal bAlreadyDespatched As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal bPrintToPrinter As Boolean = False, Optional ByVal sPrinterName As String = "", Optional ByVal bSuppressErrors As Boolean = False) As Boolean
        PrintPackage = False
        Try
            Dim lstPackageIDs As New List(Of Long)
            lstPackageIDs.Add(lPackageID)
            Dim printing As New clsPackageSheetPrint(lstPackageIDs, typConnection)
            printing.PrintDocument(typConnection, bPrintToPrinter, sPrinterName, bSuppressErrors)
            PrintPackage = Not printing._bFailed
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reloads the shared format cache from the PACKAGE_SHEET_PRINTING_FORMAT parameter set. On an
    ''' empty dataset nothing changes, so any earlier cache stays in place; on a database error the
    ''' error is reported and the cache is likewise left as it was.
    ''' </summary>
    Private Sub LoadFormats(ByVal typConnection As IConnectionVars)
        Try
            Dim dst As DataSet = typConnection.prmParameters.GetParamDataset("PACKAGE_SHEET_PRINTING_FORMAT", True, False)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
                Case LANTAVIA.Enums.TrueFalseErrorType.True

                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    'load into hashtable
                    _hstFormats = New Hashtable
                    Dim typParam As cls_Param
                    Dim I As Integer
                    For I = 0 To dst.Tables(0).Rows.Count - 1
                        typParam = typConnection.prmParameters.PopulateParam(dst, I)
                        _hstFormats(dst.Tables(0).Rows(I).Item("Code")) = typParam
                    Next

                    ' Sorting newest first puts the latest LastUpdated in row 0. The constructor
                    ' later asks whether anything changed after this moment.
                    Dim dtv As DataView = New DataView(dst.Tables(0))
                    dtv.Sort = "LastUpdated DESC"
                    _dteLastUpdated = CDate(dtv(0).Item("LastUpdated"))
                    ' Records the language the formats were loaded for, so that a language switch
                    ' forces a reload.
                    _lLastLanguageID = sysInfo.CurrentLanguageID
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads every package up front in the order of the given IDs, so the page order follows the
    ''' caller's list.
    ''' </summary>
    Private Sub New(ByVal lstPackageIDs As List(Of Long), ByVal typConnection As IConnectionVars)
        Try
            Dim lstPackages As New List(Of cls_WMS_Package)
            For iCount As Integer = 0 To lstPackageIDs.Count - 1
                lstPackages.Add(clsPackage.GetWMS_Package(typConnection, lstPackageIDs(iCount), True, True))
            Next
            _lstPackages = lstPackages

            ' The cache is rebuilt when it has never been loaded or the language changed.
            ' Otherwise it is rebuilt only when the parameter set was updated after the newest
            ' LastUpdated seen at the last load. Or evaluates both sides, so the language is read
            ' even on the first run.
            If _hstFormats Is Nothing Or typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID Then
                LoadFormats(typConnection)
            Else
                If clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "PACKAGE_SHEET_PRINTING_FORMAT", typConnection) Then
                    LoadFormats(typConnection)
                End If
            End If

        Catch ex As Exception
            ' Marks the run as failed so that PrintPackage returns False, even though
            ' PrintDocument is still called afterwards.
            _bFailed = True
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds all pages, then shows them in the preview. Each package gets exactly one page holding
    ''' its header, as many lines as fit, and the footer.
    ''' </summary>
    Private Sub PrintDocument(ByVal typConnection As IConnectionVars, Optional ByVal bPrintToPrinter As Boolean = False, Optional ByVal sPrinterName As String = "", Optional ByVal bSuppressErrors As Boolean = False)

        Dim iSectionHeight As Integer

        Try

            Dim hstImages As New Hashtable
            Dim iCount As Integer

            ' Starts from an empty array so the ReDim Preserve calls below append from index 0.
            ReDim _sPages(-1)
            _iPageNumber = 0

            ' Called only for its ByRef height; the returned markup is discarded, and the footer
            ' is fetched again for each page.
            Call GetFooter(_iFooterHeight, typConnection)
            _bMoreToCome = True

            For _iPackageCounter = 0 To _lstPackages.Count - 1
                ' Every package after the first closes the page before it, so the page count
                ' equals the package count. With no packages the loop is skipped, and one empty
                ' page is still stored below.
                If _iPageNumber > 0 Then
                    'close the previous page
                    ReDim Preserve _sPages(_sPages.Length)
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New StringBuilder
                    _iCurrPageHeight = 0
                End If

                _iPageNumber += 1
                _stbCurrentPage.Append(GetHeader(iSectionHeight, typConnection))
                _iCurrPageHeight += iSectionHeight
                ' Reset because GetPackageLines adds to iSectionHeight rather than assigning it.
                iSectionHeight = 0

                _bMoreToCome = False
                ' Lines get the space left after the header and the reserved footer; for example,
                ' a header of 40 and a footer of 20 leave 297 - 40 - 20 = 237.
                _stbCurrentPage.Append(GetPackageLines(CInt(dPageHeight - _iCurrPageHeight - _iFooterHeight), iSectionHeight, typConnection))
                _iCurrPageHeight += iSectionHeight
                iSectionHeight = 0

                ' The footer's height is not added to _iCurrPageHeight here, because its space was
                ' already reserved through _iFooterHeight.
                _stbCurrentPage.Append(GetFooter(_iFooterHeight, typConnection))

            Next

            'put the final page in the array
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            'add page numbers
            For iCount = 0 To _sPages.Length - 1
                _stbCurrentPage = New StringBuilder(_sPages(iCount))
                _stbCurrentPage.Replace("%PageNo%", CStr(iCount + 1))
                _stbCurrentPage.Replace("%NumPages%", CStr(_sPages.Length))
                _sPages(iCount) = _stbCurrentPage.ToString
            Next

            ' Only the first page's markup is scanned for images to add to _hstImages.
            clsPrinting.GetPrintingImages(_sPages(0), _hstImages, typConnection)
            Dim preview As New Print_Preview.PrintPreview(False)
            ' Editing in the preview is allowed only when the security object reports IsSuperUser,
            ' which is read late-bound by name.
            preview.EditingMode = CBool(CallByName(typConnection.chlHandler.SecurityObject, "IsSuperUser", CallType.Get))
            preview.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)

        Catch ex As Exception
            _bFailed = True
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the DocumentHeader template filled for the current package and stores that package's
    ''' barcode image. The section height comes from GetReportXML.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars) As String
        GetHeader = ""
        Try
            Dim stb As New StringBuilder
            stb.Append(GetReportXML("DocumentHeader", iSectionHeight, typConnection))

            With _lstPackages(_iPackageCounter)
                stb.Replace("%PalletNo%", System.Web.HttpUtility.HtmlEncode(.PalletNo))
                ' The barcode element name and the image key both carry the package index, so each
                ' page points at the image made for its own package.
                stb.Replace("%BarcodeName%", "BarCode" & CStr(_iPackageCounter))
                stb.Replace("%IncludeSlipsheet%", clsYesNoVar.GetValue(typConnection, .IncludeSlipSheet, LANTAVIA.Enums.ReturnTypes.Description))

                _hstImages("BARCODE" & CStr(_iPackageCounter)) = clsBarCodeInfo.GetBarCodeImage("PACKAGE_SHEET", .Barcode, typConnection, False)
            End With

            GetHeader = stb.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Fills the DocumentFooter template with the current date and time. Because it runs once per
    ''' page, each page gets its own timestamp.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars) As String
        GetFooter = ""
        Try
            Dim stb As New StringBuilder
            stb.Append(GetReportXML("DocumentFooter", iSectionHeight, typConnection))

            stb.Replace("%PrintWhen%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime")))

            GetFooter = stb.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Appends one PackageLine template per line of the current package while iAvailable leaves
    ''' enough room, then the LinesFooter if all lines fit. Heights are added into the caller's
    ''' iSectionHeight, so it must start at 0. Example: 237 available and a line height of 10 give
    ''' 23 lines (230); then 7 remains, and the 24th line sets _bMoreToCome and stops the loop.
    ''' </summary>
    Private Function GetPackageLines(ByVal iAvailable As Integer, ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars) As String
        GetPackageLines = ""
        Dim stbLines As StringBuilder
        Dim sDocumentLine As String
        Dim iThisSection As Integer
        Try
            stbLines = New StringBuilder
            sDocumentLine = ""
            ' Lines start directly below what the page already holds.
            Dim iYStart As Integer = _iCurrPageHeight

            ' The template and its height are read once, so iThisSection is the height of every
            ' line.
            sDocumentLine = GetReportXML("PackageLine", iThisSection, typConnection)

            With _lstPackages(_iPackageCounter)
                For iLines As Integer = 0 To .PackageLines.Count - 1

                    If iAvailable < iThisSection Then
                        _bMoreToCome = True
                        Exit For
                    End If

                    stbLines.Append(sDocumentLine)
                    With .PackageLines(iLines)
                        ' The position and field replacements run over the whole builder. This
                        ' works because earlier lines already had their placeholders replaced, so
                        ' only the newly appended line still contains them.
                        clsCommonFunctions.SetXMLPosition(stbLines, "LineYStart", iYStart, typConnection)
                        stbLines.Replace("%ProductCode%", System.Web.HttpUtility.HtmlEncode(._ProductCode))
                        stbLines.Replace("%ProductDesc%", System.Web.HttpUtility.HtmlEncode(._ProductDesc))
                        stbLines.Replace("%SerialBatch%", System.Web.HttpUtility.HtmlEncode(.SerialBatch))
                        stbLines.Replace("%UseByDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(.UseByDate, "DATE_Short")))
                        stbLines.Replace("%MfgDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(.MfgDate, "DATE_Short")))
                        stbLines.Replace("%UOM%", System.Web.HttpUtility.HtmlEncode(._UOMCode))
                        stbLines.Replace("%Quantity%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(.Quantity, "Decimal")))
                    End With

                    iSectionHeight += iThisSection
                    iYStart += iThisSection
                    iAvailable -= iThisSection
                Next
            End With

            ' The lines footer is added only when every line fit. Its own height replaces the line
            ' height in iThisSection, and it is placed at the next free Y position.
            If Not _bMoreToCome Then
                'append the document lines footer
                stbLines.Append(GetReportXML("LinesFooter", iThisSection, typConnection))
                clsCommonFunctions.SetXMLPosition(stbLines, "LineYStart", iYStart, typConnection)
                iSectionHeight += iThisSection
                iYStart += iThisSection
                iAvailable -= iThisSection
            End If

            GetPackageLines = stbLines.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Looks up a section template by name: TextField4 holds the markup and NumField1 the height,
    ''' rounded to an Integer by CInt. An unknown name returns an empty string and leaves
    ''' iSectionHeight unchanged.
    ''' </summary>
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, ByVal typConnection As IConnectionVars) As String
        'get the text and the height
        GetReportXML = ""
        Try
            Dim typParam As cls_Param = CType(_hstFormats(sReportName), cls_Param)
            If typParam IsNot Nothing Then
                GetReportXML = typParam.TextField4
                iSectionHeight = CInt(typParam.NumField1)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
