Option Strict Off
Option Explicit On


Imports Microsoft.VisualBasic.DateAndTime
Imports System.Reflection.MethodBase
Imports CommonLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Interfaces.Globals
Imports LANTAVIA.Interfaces.Enums
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Public Class clsPrintManifestTallySheet

#Region "---------- Variables Declaration ----------"

    ''' <summary>
    ''' This is taken from the DocumentHeader format and defaults to 297.
    ''' </summary>
    Private _dPageHeight As Double 'Will hold Manifest page height
    Private _stbCurrentPage As New System.Text.StringBuilder 'Will hold the XML for the current page

    ''' <summary>
    ''' One XML string per page, assembled by PrintDocument.
    ''' </summary>
    Private _sPages() As String 'Will hold all the pages

    ''' <summary>
    ''' This stays 0 until the first page is started.
    ''' </summary>
    Private _iPageNumber As Integer 'The current page number

    'This value will remember how many account consignments have been printed already
    Private _iAccountConsignCounter As Integer
    'This value will remember how many CODs have been printed already
    Private _iCODConsignCounter As Integer
    'This will be true if more pages need to be added
    Private _bMoreToCome As Boolean
    'This will be true if the accounts customers total line have been printed
    Private _bPrintedAccountTotal As Boolean
    'This will be true if the COD customers total line have been printed
    Private _bPrintedCODTotal As Boolean
    'This will be true if manifest info is being printed, but not on page 1
    Private _bContinued As Boolean
    ' The height of the unfinished page
    Private _dCurrPageHeight As Double

    'Manifest dtv
    Private _dtvManifest As DataView
    ''' <summary>
    ''' Holds both account and COD rows. The filter decides which set the counters index.
    ''' </summary>
    Private _dtvConsignments As DataView

    Private _lManifestID As Long
    Private _typCompanyInfo As cls_CompanyInfo
    Private _sContinued As String
    'These are used for the manifest totals line between the account and COD lines
    Private _iTotalAccountItems As Integer
    ''' <summary>
    ''' The totals accumulate across pages, so each total line covers every row of its kind.
    ''' </summary>
    Private _decTotalAccountInvAmount As Decimal
    Private _iTotalCODItems As Integer
    Private _decTotalCODInvAmount As Decimal

    'These are used for the logo images in printing
    'This is the images for pictures
    Private _hstImages As Hashtable

    'This controls the number of lines available for credit note items
    Private _iMaxCreditNoteLines As Integer = 4

    'This holds the XML formats for this line type
    Private Shared _hstFormats As Hashtable
    'This holds the language id of the XML formats - when this is changed new formats are loaded
    Private Shared _lLastLanguageID As Long
    'This holds the last time the contents of the table were updated
    Private Shared _dteLastUpdated As Date

#End Region

#Region "---------- Routine and Functions ----------"

    Private Sub LoadFormats(typConnection As IConnectionVars)
        '-----------------------------------------------------------------------------------------------------------------------
        ' Created   : 
        ' Purpose   : This sub loads all the print formats into the report format hashtable
        ' Modifier  : 
        ' Modified  : 
        ' Change    : 
        '-----------------------------------------------------------------------------------------------------------------------

        Try
            ' Each row is one named section format. TextField4 holds the XML, NumField1 the
            ' section height and NumField2 the page height, as read in GetReportXML.
            Dim dstFormats = typConnection.prmParameters.GetParamDataset("DRIVER_TALLY_PRINTING_FORMAT", True, False)

            'Make sure we are dealing with real data
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstFormats)

                ' On error, any previously loaded formats stay in use.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Exit Sub

                Case TrueFalseErrorType.False
                    Dim typParam As cls_Param
                    Dim iCounter As Integer

                    'Create a new hashtable
                    _hstFormats = New Hashtable

                    'We already checked for null table rows
                    For iCounter = 0 To dstFormats.Tables(0).Rows.Count - 1
                        typParam = typConnection.prmParameters.PopulateParam(dstFormats, iCounter)
                        ' Rows are keyed by Code, so a duplicate code keeps the later row.
                        _hstFormats(dstFormats.Tables(0).Rows(iCounter).Item("Code")) = typParam
                    Next

                    'Update the time stamp of the last update
                    Dim dtvLastUpdate As New DataView(dstFormats.Tables(0))
                    dtvLastUpdate.Sort = "LastUpdated DESC"
                    ' The newest LastUpdated in the set becomes the reference time for the next
                    ' update check.
                    _dteLastUpdated = dtvLastUpdate(0).Item("LastUpdated")

                ' With no rows, _hstFormats keeps its previous value. If it is still Nothing,
                ' every GetReportXML call reports an error and returns an empty string.
                Case TrueFalseErrorType.True
                    'There are no formats in the database
            End Select

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "---------- Constructor ----------"

    ''' <summary>
    ''' Loads the manifest header row and its consignments using stored queries, and refreshes the
    ''' shared print formats. Any failure is reported and leaves a view unset.
    ''' </summary>
    Public Sub New(lManifestID As Long, typConnection As IConnectionVars)

        '-----------------------------------------------------------------------------------------------------------------------
        ' Created   : 25/01/07
        ' Purpose   : The constructor 
        ' Modifier  : 
        ' Modified  : 
        ' Change    : 
        '-----------------------------------------------------------------------------------------------------------------------
        Try
            'Get manifest header information

            Dim typSQL As New cls_SQLStatements
            Dim strSQL As String = ""

            ' The query text comes from stored statements looked up by name, with %ManifestID% and
            ' %LangID% as text placeholders.
            typSQL = clsGridInfo.GetSQLStatement("WHERE [NAME] = 'prnTallySheetManifestPrintQuery'", typConnection)

            If typSQL.SQL_Statement = "" Then
                typConnection.chlHandler.MLMsg_Handler("clsPrintManifestTallySheet_1", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            ' lManifestID is a Long, so only digits are inserted into the SQL.
            strSQL = typSQL.SQL_Statement.Replace("%ManifestID%", lManifestID.ToString)
            strSQL = strSQL.Replace("%LangID%", sysInfo.CurrentLanguageID.ToString)

            _dtvManifest = typConnection.dbcConnector.GetDataView(strSQL)

            ' A failed query leaves the view unset, and PrintDocument then exits without printing.
            If _dtvManifest Is Nothing OrElse _dtvManifest.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Exit Sub
            End If

            typSQL = clsGridInfo.GetSQLStatement("WHERE [Name] = 'prnTallySheetConsignmentPrintQuery'", typConnection)

            If typSQL.SQL_Statement = "" Then
                typConnection.chlHandler.MLMsg_Handler("clsPrintManifestTallySheet_2", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            strSQL = typSQL.SQL_Statement.Replace("%ManifestID%", lManifestID.ToString)
            strSQL = strSQL.Replace("%LangID%", sysInfo.CurrentLanguageID.ToString)

            _dtvConsignments = typConnection.dbcConnector.GetDataView(strSQL)

            If _dtvConsignments Is Nothing OrElse _dtvConsignments.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Exit Sub
            End If

            _lManifestID = lManifestID

            _sContinued = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "(Cont.)", SearchParam_SortByTypes.Code)

            'Check to see if the formats have been loaded, if not then load them and do not check for updates
            If _hstFormats Is Nothing Or _lLastLanguageID <> sysInfo.CurrentLanguageID Then
                'Load the formats
                LoadFormats(typConnection)
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "DRIVER_TALLY_PRINTING_FORMAT", typConnection) Then
                ' The formats are shared by all instances and are reloaded when the parameter
                ' table has changed since _dteLastUpdated.
                LoadFormats(typConnection)
            End If

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "---------- Public Routines and Functions ----------"

    ''' <summary>
    ''' Prints directly when printer settings are given, and otherwise opens a preview.
    ''' </summary>
    Public Shared Sub PrintTallySheet(lManifestID As Long, typConnection As IConnectionVars, Optional pstSettings As System.Drawing.Printing.PrinterSettings = Nothing)
        '-----------------------------------------------------------------------------------------------------------------------
        ' Created   : 25/01/07
        ' Purpose   : Main calling procedure that prints the manifest tally sheet
        ' Modifier  : 
        ' Modified  : 
        ' Change    : 
        '-----------------------------------------------------------------------------------------------------------------------
        Try
            ' Constructor failures are reported inside the constructor. PrintDocument then finds
            ' the views unset and does nothing.
            Dim objPrintManifestTallySheet As New clsPrintManifestTallySheet(lManifestID, typConnection)
            Dim bDirectPrint As Boolean

            If Not pstSettings Is Nothing Then bDirectPrint = True
            objPrintManifestTallySheet.PrintDocument(bDirectPrint, pstSettings, typConnection)

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Builds every page as an XML string, numbers the pages, then previews or prints them. The
    ''' counters and printed flags are never reset, so a second call on the same instance starts
    ''' with every section already marked printed.
    ''' </summary>
    Public Sub PrintDocument(bPrintDirectlyToPrinter As Boolean, pstSettings As System.Drawing.Printing.PrinterSettings, typConnection As IConnectionVars)
        '-----------------------------------------------------------------------------------------------------------------------
        ' Created   : 25/01/07
        ' Purpose   : This sub loops through pages creating each page of the report
        ' Modifier  : 
        ' Modified  : 
        ' Change    : 
        '-----------------------------------------------------------------------------------------------------------------------

        Try
            'Make sure we are dealing with real documents
            If _dtvManifest Is Nothing OrElse _dtvManifest.Table Is Nothing OrElse _
                _dtvConsignments Is Nothing OrElse _dtvConsignments.Table Is Nothing Then Exit Sub

            Dim iCounter As Integer, sHeader As String = "", sFooter As String = "", sTallySheet As String = ""
            Dim dHeaderHeight As Double, dFooterHeight As Double, dTallySheetHeight As Double
            Dim dSpaceRemaining As Double

            'Start with no pages
            ReDim _sPages(-1)

            'Get the standard manifest header and footers
            sHeader = GetHeader(dHeaderHeight, typConnection)
            sFooter = GetFooter(dFooterHeight, typConnection)
            '2015-11-13 Move the totals bar above the footers
            sTallySheet = GetReportXML("CashTally", dTallySheetHeight, typConnection)

            'Add all the details
            _bMoreToCome = True

            'Go through each manifest consignment until all consignments have been printed 
            Do While _bMoreToCome
                'Reset the more to come flags
                _bMoreToCome = False

                'Dont create a page if there are no consignment details to print
                If _iPageNumber > 0 Then
                    'Save the current page
                    ReDim Preserve _sPages(_sPages.Length)
                    ' The previous page is only stored once page 1 exists, so the first pass never
                    ' saves an empty page.
                    _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString
                    _stbCurrentPage = New System.Text.StringBuilder
                    _dCurrPageHeight = 0
                End If

                'Add a new page
                _iPageNumber += 1

                'Add the header
                _stbCurrentPage.Append(sHeader)
                ' The same header string, captured once before the loop, goes on every page, so
                ' every page shows the same print time.
                _dCurrPageHeight += dHeaderHeight

                'Reset the distance value
                dSpaceRemaining = 0

                'Set the Credit Note details
                If _iPageNumber = 1 Then
                    ' The space offered to each section is the page height less what is used and
                    ' less the footer. For example, 297 - 60 header - 15 footer = 222.
                    _stbCurrentPage.Append(GetCreditNoteDetails(_dPageHeight - _dCurrPageHeight - dFooterHeight, dSpaceRemaining, typConnection))
                    _dCurrPageHeight += dSpaceRemaining
                    dSpaceRemaining = 0
                End If

                'CREATE ACCOUNT CUSTOMERS TALLY
                If Not _bMoreToCome Then
                    'Get the Account customers detail
                    _stbCurrentPage.Append(GetAccountDetails(_dPageHeight - _dCurrPageHeight - dFooterHeight, dSpaceRemaining, typConnection))
                    ' Once a section sets _bMoreToCome, the later sections are skipped on this
                    ' page and the loop starts another page.
                    _dCurrPageHeight += dSpaceRemaining
                    dSpaceRemaining = 0
                End If

                'CREATE COD CUSTOMERS
                If Not _bMoreToCome Then
                    'Get the COD customers detail
                    _stbCurrentPage.Append(GetCODDetails(_dPageHeight - _dCurrPageHeight - dFooterHeight, dSpaceRemaining, typConnection))
                    _dCurrPageHeight += dSpaceRemaining
                    dSpaceRemaining = 0
                End If

                'NO NEED TO CHECK FOR SIGNATURE - NO NEED FOR MILEAGE
                If Not _bMoreToCome Then
                    'If there is enough space above the footer for the totals then print the totals bar
                    If _dPageHeight - _dCurrPageHeight - dFooterHeight < dTallySheetHeight Then
                        ' There is no room for the tally bar. Another pass adds a page whose
                        ' sections are all marked printed, so that page holds only the header, the
                        ' bar and the footer.
                        _bMoreToCome = True
                    Else
                        'Add the line to the page
                        'Tally line needs to be printed above footer
                        _stbCurrentPage.Append(sTallySheet)
                        ' The bar's offset is the height used so far plus 2. _dCurrPageHeight is
                        ' not advanced for it, because only the footer follows.
                        clsCommonFunctions.SetXMLPosition(_stbCurrentPage, "LineYPlus", CInt(_dCurrPageHeight + 2), typConnection)
                    End If
                End If

                'Add the footer
                _stbCurrentPage.Append(sFooter)

            Loop

            'Save the current page
            ReDim Preserve _sPages(_sPages.Length)
            _sPages(_sPages.Length - 1) = _stbCurrentPage.ToString

            'Now look through all the pages replacing page numbers and number of pages
            For iCounter = 0 To _sPages.Length - 1
                _stbCurrentPage = New System.Text.StringBuilder(_sPages(iCounter))
                ' Placeholders are replaced only after all pages exist, so %NumPages% is the final
                ' count. Page numbers start at 1.
                _stbCurrentPage.Replace("%PageNo%", iCounter + 1)
                _stbCurrentPage.Replace("%NumPages%", _sPages.Length)
                _sPages(iCounter) = _stbCurrentPage.ToString
            Next

            clsPrinting.GetPrintingImages(_sPages(_sPages.Length - 1), _hstImages, typConnection) 'One more time to fill last page

            'Print the report
            Dim prPrint As New Print_Preview.PrintPreview(False)

            ' Only super users get editing mode in the preview.
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then prPrint.EditingMode = True

            If typConnection.chlHandler.SuppressMessages Then Print_Preview.PrintPreview.SuppressErrors = True

            If bPrintDirectlyToPrinter Then

                Print_Preview.PrintPreview.SuppressErrors = True 'No messages about cartons when printing directly!!
                prPrint.PrintToPrinter(_sPages, typConnection.chlHandler.ApplicationObject, pstSettings, _hstImages)

                ' Direct-print problems are logged rather than shown, because messages are
                ' suppressed for direct printing.
                If Print_Preview.PrintPreview.ErrorException IsNot Nothing Then
                    typConnection.chlHandler.LogError(GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException.ToString)
                End If

            Else
                ' Control returns here after the preview as well, so the manifest is flagged as
                ' printed below even when it was only previewed.
                prPrint.PrintPreview(_sPages, typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            End If

            'Mark the Manifest as being printed
            clsTMS_Manifest.UpdatePrintedFlag(_lManifestID, YesNoType.Yes, typConnection)

        Catch Exp As Exception
            ' An exception before the flag update leaves the manifest marked as not printed.
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "---------- Private Functions ----------"

    ''' <summary>
    ''' Returns the header XML and passes its height back through dSectionHeight. The first call
    ''' also sets _dPageHeight.
    ''' </summary>
    Private Function GetHeader(ByRef dSectionHeight As Double, typConnection As IConnectionVars) As String
        '-----------------------------------------------------------------------------------------------------------------------
        ' Created   : 25/01/07
        ' Purpose   : This function returns the manifest header
        ' Modifier  : 
        ' Modified  : 
        ' Change    : 
        '-----------------------------------------------------------------------------------------------------------------------
        Dim stbHeader As New System.Text.StringBuilder

        Try
            'Get the company information
            If _typCompanyInfo Is Nothing Then
                'Get the CompanyInfo
                _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            End If

            If _iPageNumber <= 1 Then
                stbHeader.Append(GetReportXML("DocumentHeader", dSectionHeight, typConnection, _dPageHeight))
            Else
                ' The literal 0 goes to a ByRef parameter, so any page height in the PageHeader
                ' format is discarded and _dPageHeight keeps its value. PrintDocument calls this
                ' once, before the page loop, while _iPageNumber is still 0, so that call takes
                ' the DocumentHeader branch.
                stbHeader.Append(GetReportXML("PageHeader", dSectionHeight, typConnection, 0))
            End If

            ' This falls back to 297 when the DocumentHeader format has no page height or is
            ' missing, because GetReportXML then leaves _dPageHeight at 0. It runs after the
            ' format lookup so that it covers both cases.
            If _dPageHeight = 0 Then _dPageHeight = 297

            'Populate the header
            stbHeader.Replace("%PrintedByName%", System.Web.HttpUtility.HtmlEncode(typConnection.chlHandler.UserName))
            ' Values are HTML-encoded so that characters such as & and < cannot break the page
            ' XML.
            stbHeader.Replace("%PrintWhen%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime"))) 'Now is Date and time on some computers

            'General Information
            stbHeader.Replace("%CompanyName%", System.Web.HttpUtility.HtmlEncode(_typCompanyInfo.Name))

            'Fill in the manifest details
            With _dtvManifest(0)
                ' An empty manifest view throws on row 0. The error is reported and the header
                ' comes back with its placeholders still in place.
                stbHeader.Replace("%FromDepotName%", System.Web.HttpUtility.HtmlEncode(.Item("FromDepotName").ToString))
                stbHeader.Replace("%DeliveryRunCodes%", System.Web.HttpUtility.HtmlEncode(.Item("DeliveryRunCodes").ToString))
                stbHeader.Replace("%DeliveryRunDescs%", System.Web.HttpUtility.HtmlEncode(.Item("DeliveryRunDescs").ToString))
                stbHeader.Replace("%NumDrops%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(.Item("NumDrops").ToString, 0), Double), "Integer")))
                stbHeader.Replace("%NumCons%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(.Item("NumCons").ToString, 0), Double), "Integer")))
                stbHeader.Replace("%Note%", System.Web.HttpUtility.HtmlEncode(.Item("Note").ToString))
                stbHeader.Replace("%DriverName%", System.Web.HttpUtility.HtmlEncode(.Item("DriverName").ToString)) 'Manifest driver name
                stbHeader.Replace("%Fleets%", System.Web.HttpUtility.HtmlEncode(.Item("FleetCodes").ToString)) 'Manifest fleets
                stbHeader.Replace("%FleetRegos%", System.Web.HttpUtility.HtmlEncode(.Item("FleetRego").ToString)) 'Manifest fleets regos
                stbHeader.Replace("%TotalWeight%", typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(.Item("TotalWeight").ToString, 2), Double), "Decimal")) 'Total Weight
                stbHeader.Replace("%MaxWeight%", typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(.Item("MaxWeight").ToString, 2), Double), "Decimal")) 'Max Weight
                stbHeader.Replace("%ManifestNumber%", System.Web.HttpUtility.HtmlEncode(.Item("ManifestNumber").ToString))
                ' A null ManifestDate cannot be cast to Date, so it throws here and the remaining
                ' placeholders are left unreplaced.
                stbHeader.Replace("%ManifestDay%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CType(.Item("ManifestDate"), Date), "DATE_FullDay")))
                stbHeader.Replace("%ManifestDate%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(CType(.Item("ManifestDate"), Date), "DATE_Short")))
                stbHeader.Replace("%Note%", System.Web.HttpUtility.HtmlEncode(.Item("Note").ToString))
                stbHeader.Replace("%FromDepotAddress%", System.Web.HttpUtility.HtmlEncode(.Item("FromDepotAddress").ToString))
                stbHeader.Replace("%FromDepotSubStatePost%", System.Web.HttpUtility.HtmlEncode(.Item("FromDepotSubStatePost").ToString))
                stbHeader.Replace("%SubcontractorName%", System.Web.HttpUtility.HtmlEncode(.Item("SubcontractorName").ToString))
            End With

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try

        'Return the results 
        Return stbHeader.ToString

    End Function

    Private Function GetFooter(ByRef dSectionHeight As Double, typConnection As IConnectionVars) As String
        '-----------------------------------------------------------------------------------------------------------------------
        ' Created   : 25/01/07
        ' Purpose   : This function returns the manifest footer
        ' Modifier  : 
        ' Modified  : 
        ' Change    : 
        '-----------------------------------------------------------------------------------------------------------------------
        Dim stbFooter As New System.Text.StringBuilder

        Try
            'Get the Footer
            stbFooter.Append(GetReportXML("DocumentFooter", dSectionHeight, typConnection))

            'Input the label names
            stbFooter.Replace("%PrintedByName%", System.Web.HttpUtility.HtmlEncode(typConnection.chlHandler.UserName))
            stbFooter.Replace("%PrintWhen%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime"))) 'Now is Date and time on some computers

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try

        'Return the results 
        Return stbFooter.ToString

    End Function

    ''' <summary>
    ''' dAvail is the space left on the page, and the section's height is added to dSectionHeight,
    ''' which the caller resets to 0.
    ''' </summary>
    Private Function GetCreditNoteDetails(dAvail As Double, ByRef dSectionHeight As Double, typConnection As IConnectionVars) As String
        '-----------------------------------------------------------------------------------------------------------------------
        ' Created   : 25/01/07
        ' Purpose   : This function gets the credit note section
        ' Modifier  : 
        ' Modified  : 
        ' Change    : 
        '-----------------------------------------------------------------------------------------------------------------------
        Dim stbCreditNote As New System.Text.StringBuilder

        Try
            'Get the relevant formats
            Dim sLine As String = "", dLinePos As Double, sHeader As String = ""
            Dim dLineHeight As Double, dHeaderHeight As Double

            ' Returns nothing once the COD total has been printed.
            If _bPrintedCODTotal Then Exit Try

            'Get the top pos of the first line
            dLinePos = _dCurrPageHeight

            'Get the manifest line formats
            sLine = GetReportXML("CreditNoteLine", dLineHeight, typConnection)
            ' If even the credit note header does not fit, the whole section is left out and no
            ' further page is requested for it.
            sHeader = GetReportXML("CreditNoteHeader", dHeaderHeight, typConnection)

            'Now loop through all the detail of the current manifest
            If dAvail >= dHeaderHeight Then
                'Add the credit note header
                stbCreditNote.Append(sHeader)
                clsCommonFunctions.SetXMLPosition(stbCreditNote, "LineYPlus", CInt(dLinePos), typConnection)
                dLinePos += dHeaderHeight

                dAvail -= dHeaderHeight
                dSectionHeight += dHeaderHeight

                'Output the blank lines under the credit note
                Dim iCreditCounter As Integer
                ' This outputs a fixed number of blank lines (_iMaxCreditNoteLines, 4 unless
                ' changed) for handwritten credit notes. No data rows are read here.
                For iCreditCounter = 0 To (_iMaxCreditNoteLines - 1)

                    'If there is not enough room then continue on the next page
                    'There is no bar for the credit note (bullet)
                    If dAvail < dLineHeight Then
                        ' Credit note lines are only built on page 1, so blank lines that do not
                        ' fit there are not carried onto later pages.
                        _bMoreToCome = True
                        Exit For
                    End If
                    stbCreditNote.Append(sLine)
                    clsCommonFunctions.SetXMLPosition(stbCreditNote, "LineYPlus", CInt(dLinePos), typConnection)
                    dLinePos += dLineHeight

                    dAvail -= dLineHeight
                    dSectionHeight += dLineHeight
                Next
                'Add the credit note total on the last line
                sLine = GetReportXML("CreditNoteTotal", dLineHeight, typConnection)

                'Add the credit note total line
                stbCreditNote.Append(sLine) 'Add the total line
                clsCommonFunctions.SetXMLPosition(stbCreditNote, "LineYPlus", CInt(dLinePos), typConnection)
                dSectionHeight += dLineHeight
                dAvail -= dLineHeight
                ' dLinePos is now the bottom of the total line. For example, starting at 60 with a
                ' header of 8, four lines of 6 and a total of 6 gives 60 + 8 + 24 + 6 = 98, which
                ' is what %EndOfCreditLines% receives.
                dLinePos += dLineHeight

                'Save the position of the credit note lines
                stbCreditNote.Replace("%EndOfCreditLines%", dLinePos)

                ' The gap counts towards the section height but not towards %EndOfCreditLines%.
                dSectionHeight += 3 'Add a gap below the line
            End If

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try

        'Return the results 
        Return stbCreditNote.ToString

    End Function

    ''' <summary>
    ''' Builds the account rows that fit in dAvail. The rows continue across pages through
    ''' _iAccountConsignCounter.
    ''' </summary>
    Private Function GetAccountDetails(dAvail As Double, ByRef dSectionHeight As Double, typConnection As IConnectionVars) As String
        '-----------------------------------------------------------------------------------------------------------------------
        ' Created   : 25/01/07
        ' Purpose   : This function gets the items for the current Account Customer
        ' Modifier  : 
        ' Modified  : 
        ' Change    : 
        '-----------------------------------------------------------------------------------------------------------------------
        Dim stbItem As New System.Text.StringBuilder

        Try
            'Reset variables
            Dim sLine As String = "", dLinePos As Double, sHeader As String = ""
            Dim dLineHeight As Double, dHeaderHeight As Double
            Dim sTotal As String
            Dim dTotalHeight As Double

            If _bPrintedAccountTotal Then Exit Try

            'Add the account customer header
            dLinePos = _dCurrPageHeight 'Reset the position to the end of the page

            'Get the manifest line formats
            sLine = GetReportXML("AccountCustomerLine", dLineHeight, typConnection)
            sHeader = GetReportXML("AccountCustomerHeader", dHeaderHeight, typConnection)

            'Now loop through all the detail of the current manifest
            If dAvail >= dHeaderHeight Then

                'Create a record filter to service only the Account Customers is this is an account customer
                _dtvConsignments.RowFilter = "IsCODCust = " & 0

                ' The filter is reapplied on every call because GetCODDetails switches the shared
                ' view to COD rows. _iAccountConsignCounter indexes the filtered view, so the
                ' filter must be in place before the counter is used.
                If _dtvConsignments.Count = 0 Then
                    ' With no account consignments, no header is output, no height is used, and
                    ' the section is marked done on every later page.
                    _bPrintedAccountTotal = True
                    Exit Try
                End If

                'Add the account customer header
                stbItem.Append(sHeader)
                clsCommonFunctions.SetXMLPosition(stbItem, "LineYPlus", CInt(dLinePos), typConnection)
                dLinePos += dHeaderHeight

                dAvail -= dHeaderHeight
                dSectionHeight += dHeaderHeight

                'Add the Account Customer lines
                For _iAccountConsignCounter = _iAccountConsignCounter To _dtvConsignments.Count - 1
                    'If there is not enough room then add the account total bar
                    If dAvail < dLineHeight Then
                        ' Leaving the loop here keeps _iAccountConsignCounter on the first
                        ' unprinted row, and the next page resumes from that row. A loop that
                        ' completes leaves the counter equal to Count, so later pages print no
                        ' account lines.
                        _bMoreToCome = True
                        Exit For
                    End If
                    stbItem.Append(sLine)
                    clsCommonFunctions.SetXMLPosition(stbItem, "LineYPlus", CInt(dLinePos), typConnection)

                    With _dtvConsignments.Item(_iAccountConsignCounter)
                        'Input the values
                        stbItem.Replace("%InvoiceNo%", System.Web.HttpUtility.HtmlEncode(.Item("SalesInvNo").ToString))
                        stbItem.Replace("%ConsignmentNumber%", System.Web.HttpUtility.HtmlEncode(.Item("Consignment_Number").ToString))
                        stbItem.Replace("%ConsignmentReference%", System.Web.HttpUtility.HtmlEncode(.Item("Consignment_Reference").ToString))
                        stbItem.Replace("%ConsignInstructions%", System.Web.HttpUtility.HtmlEncode(.Item("Consignment_Instructions").ToString))
                        If IsDBNull(.Item("PickupDate")) Then
                            stbItem.Replace("%PickupDate%", "")
                        Else
                            stbItem.Replace("%PickupDate%", typConnection.mlpProcessor.FormatDate(CType(.Item("PickupDate"), Date), "DATE_Short"))
                        End If
                        If IsDBNull(.Item("DeliveryDate")) Then
                            stbItem.Replace("%DeliveryDate%", "")
                        Else
                            stbItem.Replace("%DeliveryDate%", typConnection.mlpProcessor.FormatDate(CType(.Item("DeliveryDate"), Date), "DATE_Short"))
                        End If
                        stbItem.Replace("%CustomerCode%", System.Web.HttpUtility.HtmlEncode(.Item("DebtorNo").ToString))
                        stbItem.Replace("%CustomerName%", System.Web.HttpUtility.HtmlEncode(.Item("DebtorName").ToString))
                        stbItem.Replace("%DebtorNo%", System.Web.HttpUtility.HtmlEncode(.Item("DebtorNo").ToString))

                        stbItem.Replace("%ReceiverSuburb%", System.Web.HttpUtility.HtmlEncode(.Item("ReceiverSuburb").ToString))
                        stbItem.Replace("%SalesInvTotal%", typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(.Item("SalesInvTotal").ToString, 2), Double), "Currency"))
                        stbItem.Replace("%CODTerms%", System.Web.HttpUtility.HtmlEncode(.Item("CODTerms").ToString))
                        stbItem.Replace("%NumItems%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(.Item("NumItems"), Double), "Integer")))

                        'Add these values to the totals
                        _iTotalAccountItems += .Item("NumItems")
                        ' Totals accumulate only as rows are actually placed, and each row is
                        ' placed once. So the total line on a later page covers every account row
                        ' on every page.
                        _decTotalAccountInvAmount += gcmlFunction.GetValue(.Item("SalesInvTotal").ToString, 2)
                    End With

                    dLinePos += dLineHeight
                    dAvail -= dLineHeight
                    dSectionHeight += dLineHeight
                Next

                If Not _bMoreToCome And Not _bPrintedAccountTotal Then

                    'Get the correct account customer total header
                    sTotal = GetReportXML("AccountCustomerTotal", dTotalHeight, typConnection)

                    'Now replace the manifest values in the total line
                    If dAvail < dTotalHeight Then
                        ' The total does not fit. The next page repeats the account header with no
                        ' lines under it, because the counter is already at Count, and then prints
                        ' the total.
                        _bMoreToCome = True

                    Else
                        'Add the account cusotmer total line
                        stbItem.Append(sTotal) 'Add the total line
                        clsCommonFunctions.SetXMLPosition(stbItem, "LineYPlus", CInt(dLinePos), typConnection)
                        stbItem.Replace("%TotalItems%", typConnection.mlpProcessor.FormatNumber(CDbl(_iTotalAccountItems), "Integer"))
                        stbItem.Replace("%TotalInvoiceAmount%", typConnection.mlpProcessor.FormatNumber(_decTotalAccountInvAmount, "Currency"))

                        'Add the height of the total to the running total
                        dSectionHeight += dTotalHeight
                        dAvail -= dTotalHeight
                        dLinePos += dTotalHeight

                        _bPrintedAccountTotal = True 'The account total has been printed
                    End If
                End If

                'If the account customers did not fill 12 lines then add some basic details to fill the gap
                If dSectionHeight < 22 Then dSectionHeight = 22

                'Save the position of the account customer lines, for accounts total
                stbItem.Replace("%EndOfAccountLines%", _dCurrPageHeight + dSectionHeight)

                ' dSectionHeight was raised to at least 22 just above, and that applies even when
                ' the section continues. For example, a header of 8 plus one line of 6 gives 14,
                ' which becomes 22, so %EndOfAccountLines% is the current page height plus 22.
                If Not _bMoreToCome Then
                    ' The 3-unit gap is only added once the section has finished. It is not
                    ' included in %EndOfAccountLines%, which was already replaced.
                    dSectionHeight += 3 'Add a gap on then end of the previous section
                End If
            End If

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try

        'Return the results 
        Return stbItem.ToString

    End Function

    ''' <summary>
    ''' Builds the COD rows that fit in dAvail, continuing through _iCODConsignCounter. Unlike the
    ''' account section, it adds no gap after itself.
    ''' </summary>
    Private Function GetCODDetails(dAvail As Double, ByRef dSectionHeight As Double, typConnection As IConnectionVars) As String
        '-----------------------------------------------------------------------------------------------------------------------
        ' Created   : 25/01/07
        ' Purpose   : This function gets the items for the current COD
        ' Modifier  : 
        ' Modified  : 
        ' Change    : 
        '-----------------------------------------------------------------------------------------------------------------------
        Dim stbItem As New System.Text.StringBuilder

        Try
            'Get the relevant formats
            Dim sLine As String = "", dLinePos As Double, sHeader As String = ""
            Dim dLineHeight As Double, dHeaderHeight As Double
            Dim sTotal As String
            Dim dTotalHeight As Double

            If _bPrintedCODTotal Then Exit Try

            'Get the top pos of the first line
            dLinePos = _dCurrPageHeight 'Reset the position to the end of the page

            'Get the manifest line formats
            sLine = GetReportXML("CODCustomerLine", dLineHeight, typConnection)
            sHeader = GetReportXML("CODCustomerHeader", dHeaderHeight, typConnection)

            'Now loop through all the detail of the current manifest
            If dAvail >= dHeaderHeight Then

                'Create a record filter to service only the COD Customers
                _dtvConsignments.RowFilter = "IsCODCust = " & 1

                ' With no COD consignments, the section outputs nothing and is marked done for
                ' every later page.
                If _dtvConsignments.Count = 0 Then
                    _bPrintedCODTotal = True
                    Exit Try
                End If

                'Add the COD customer header
                stbItem.Append(sHeader)
                clsCommonFunctions.SetXMLPosition(stbItem, "LineYPlus", CInt(dLinePos), typConnection)
                dLinePos += dHeaderHeight

                dAvail -= dHeaderHeight
                dSectionHeight += dHeaderHeight

                'Add the COD customer lines
                For _iCODConsignCounter = _iCODConsignCounter To _dtvConsignments.Count - 1
                    'If there is not enough room then add the COD customer bar
                    If dAvail < dLineHeight Then
                        ' Leaving the loop here keeps _iCODConsignCounter on the first unprinted
                        ' COD row, and the next page resumes from there.
                        _bMoreToCome = True
                        Exit For
                    End If
                    stbItem.Append(sLine)
                    clsCommonFunctions.SetXMLPosition(stbItem, "LineYPlus", CInt(dLinePos), typConnection)

                    With _dtvConsignments.Item(_iCODConsignCounter)
                        'Input the values
                        stbItem.Replace("%InvoiceNo%", System.Web.HttpUtility.HtmlEncode(.Item("SalesInvNo").ToString))
                        stbItem.Replace("%ConsignmentNumber%", System.Web.HttpUtility.HtmlEncode(.Item("Consignment_Number").ToString))
                        stbItem.Replace("%ConsignmentReference%", System.Web.HttpUtility.HtmlEncode(.Item("Consignment_Reference").ToString))
                        stbItem.Replace("%ConsignInstructions%", System.Web.HttpUtility.HtmlEncode(.Item("Consignment_Instructions").ToString))
                        If IsDBNull(.Item("PickupDate")) Then
                            stbItem.Replace("%PickupDate%", "")
                        Else
                            stbItem.Replace("%PickupDate%", typConnection.mlpProcessor.FormatDate(CType(.Item("PickupDate"), Date), "DATE_Short"))
                        End If
                        If IsDBNull(.Item("DeliveryDate")) Then
                            stbItem.Replace("%DeliveryDate%", "")
                        Else
                            stbItem.Replace("%DeliveryDate%", typConnection.mlpProcessor.FormatDate(CType(.Item("DeliveryDate"), Date), "DATE_Short"))
                        End If
                        stbItem.Replace("%CustomerCode%", System.Web.HttpUtility.HtmlEncode(.Item("DebtorNo").ToString))
                        stbItem.Replace("%CustomerName%", System.Web.HttpUtility.HtmlEncode(.Item("DebtorName").ToString))
                        stbItem.Replace("%DebtorNo%", System.Web.HttpUtility.HtmlEncode(.Item("DebtorNo").ToString))

                        stbItem.Replace("%ReceiverSuburb%", System.Web.HttpUtility.HtmlEncode(.Item("ReceiverSuburb").ToString))
                        stbItem.Replace("%SalesInvTotal%", typConnection.mlpProcessor.FormatNumber(CType(gcmlFunction.GetValue(.Item("SalesInvTotal").ToString, 2), Double), "Currency"))
                        stbItem.Replace("%CODTerms%", System.Web.HttpUtility.HtmlEncode(.Item("CODTerms").ToString))
                        stbItem.Replace("%NumItems%", System.Web.HttpUtility.HtmlEncode(typConnection.mlpProcessor.FormatNumber(CType(.Item("NumItems"), Double), "Integer")))

                        'Add these values to the totals
                        _iTotalCODItems += .Item("NumItems")
                        ' The COD totals build up across pages in the same way as the account
                        ' totals, one row at a time.
                        _decTotalCODInvAmount += gcmlFunction.GetValue(.Item("SalesInvTotal").ToString, 2)
                    End With

                    dLinePos += dLineHeight
                    dAvail -= dLineHeight
                    dSectionHeight += dLineHeight
                Next

                If Not _bMoreToCome And Not _bPrintedCODTotal Then

                    'Get the correct COD customer total header
                    sTotal = GetReportXML("CODCustomerTotal", dTotalHeight, typConnection)

                    'Now replace the manifest values in the total line
                    If dAvail < dTotalHeight Then
                        ' If the total does not fit, the next page repeats the COD header with no
                        ' lines and then prints the total.
                        _bMoreToCome = True

                    Else
                        'Add the COD customer total line
                        stbItem.Append(sTotal) 'Add the total line
                        clsCommonFunctions.SetXMLPosition(stbItem, "LineYPlus", CInt(dLinePos), typConnection)
                        stbItem.Replace("%TotalItems%", typConnection.mlpProcessor.FormatNumber(CDbl(_iTotalCODItems), "Integer"))
                        stbItem.Replace("%TotalInvoiceAmount%", typConnection.mlpProcessor.FormatNumber(_decTotalCODInvAmount, "Currency"))

                        'Add the height of the total to the running total
                        dSectionHeight += dTotalHeight
                        dAvail -= dTotalHeight
                        dLinePos += dTotalHeight

                        _bPrintedCODTotal = True 'The COD total has been printed
                    End If
                End If

                'If the COD customers did not fill 12 lines then add some basic details to fill the gap
                If dSectionHeight < 22 Then dSectionHeight = 22

                'Save the position of the COD lines
                stbItem.Replace("%EndOfCODLines%", _dCurrPageHeight + dSectionHeight)
            End If

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try

        'Return the results 
        Return stbItem.ToString

    End Function


    ''' <summary>
    ''' Returns a section's XML format and, through ByRef, its height and the page height.
    ''' </summary>
    Private Function GetReportXML(sReportName As String, ByRef dSectionHeight As Double, typConnection As IConnectionVars, Optional ByRef dPageHeight As Double = 0) As String
        '-----------------------------------------------------------------------------------------------------------------------
        ' Created   : 8/05/06
        ' Purpose   : This sub gets the xml for a report
        ' Modifier  : 
        ' Modified  : 
        ' Change    : 
        '-----------------------------------------------------------------------------------------------------------------------
        Dim sReportXML As String = ""

        Try
            'Get the first text line
            Dim typParam As cls_Param = _hstFormats(sReportName)

            ' An unknown section name returns an empty string and leaves the caller's heights
            ' unchanged, so fresh locals stay at 0.
            If typParam IsNot Nothing Then
                sReportXML = typParam.TextField4
                dSectionHeight = typParam.NumField1
                dPageHeight = typParam.NumField2
            End If

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return sReportXML

    End Function


#End Region

End Class
