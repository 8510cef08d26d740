' Renders a withholding-tax certificate as markup pages and sends them to a preview window or a
' printer. The shared PrintWTForm entry point creates an instance, and its constructor reads the
' default withholding-tax format and its template-code suffix. The constructor also resolves the
' withholder address and refreshes a shared cache of print templates when it is empty, when the UI
' language has changed, or when the parameter table has been updated. PrintDocument then builds
' one page body from three templates (header, aggregated tax lines and footer) by replacing %Name%
' placeholders. It copies that body once per copy name, or once per pair of names, and hands the
' pages and their images to the preview component. GetReportXML is the only lookup into the cache,
' so LoadFormats has to have run in the constructor before any section is built.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Web
Imports System.Drawing.Printing

Public Class clsPrintWTForm

    ''' <summary>
    ''' Page height in template units. GetHeader replaces it with the header template's NumField2
    ''' when that value is positive; otherwise 210 stays.
    ''' </summary>
    Private _decPageHeight As Double = 210 'default to A4 landscape
    ''' <summary>
    ''' Accumulates header, lines and footer as one page body. Every output page is a copy of this
    ''' text with only the copy-name placeholders changed, so it must be complete before the copy
    ''' loop in PrintDocument.
    ''' </summary>
    Private _stbCurrentPage As New Text.StringBuilder
    ''' <summary>
    ''' Output pages. Reset to an empty array at the start of PrintDocument and grown one slot per
    ''' page with ReDim Preserve.
    ''' </summary>
    Private _sPages() As String
    Private _iPageNumber As Integer
    Private _iLineCounter As Integer
    Private _bLineContinued As Boolean
    Private _iCurrPageHeight As Integer
    ''' <summary>
    ''' Image table filled by clsPrinting.GetPrintingImages and then passed to the preview or
    ''' printer together with the pages.
    ''' </summary>
    Private _hstImages As New Hashtable
    Private _typWTForm As cls_WTFormPrintDetail
    Private _typCompanyInfo As cls_CompanyInfo
    ''' <summary>
    ''' Set only in the constructor, and only when the withholder address had to be looked up.
    ''' Decides whether both addresses end with the country description.
    ''' </summary>
    Private _bIncludeCountry As Boolean
    Private _typConnection As IConnectionVars

    ''' <summary>
    ''' Template cache shared by all instances, keyed by the parameter row's Code, for example
    ''' "DOCUMENT_HEADER" plus the format suffix. Rebuilt by LoadFormats and read only through
    ''' GetReportXML.
    ''' </summary>
    Private Shared _hstPrintFormats As Hashtable
    ''' <summary>
    ''' Newest LastUpdated value among the cached rows, compared against the parameter table to
    ''' decide when the cache is stale.
    ''' </summary>
    Private Shared _dteLastUpdated As Date
    ''' <summary>
    ''' Language that was current when the cache was filled; a different current language forces a
    ''' reload.
    ''' </summary>
    Private Shared _lLastLanguageID As Long
    ''' <summary>
    ''' These three are shared but overwritten by every constructor call, so all instances see the
    ''' format of the most recently created one.
    ''' </summary>
    Private Shared _typDefault_CreditorPayment As clsDefaultValueVar
    Private Shared _typWTaxFormat As cls_Param
    Private Shared _sFormatSuffix As String

    ''' <summary>
    ''' Access the print Images
    ''' </summary>
    Public Property Images() As Hashtable
        Get
            Return _hstImages
        End Get
        Set(ByVal Value As Hashtable)
            _hstImages = Value
        End Set
    End Property

    ''' <summary>
    ''' Initiates printing. 
    ''' </summary>
    Public Overloads Shared Sub PrintWTForm(ByVal typWTForm As cls_WTFormPrintDetail,
                                            ByVal typConnection As IConnectionVars,
                                            Optional ByVal bPreview As Boolean = True,
                                            Optional ByVal pstSettings As PrinterSettings = Nothing)
        ' A fresh instance per call means the page buffer and page array start empty. Failures are
        ' reported through the connection's error handler instead of being thrown to the caller.
        Try
            Dim typPrintWTForm As New clsPrintWTForm(typWTForm, typConnection)
            Call typPrintWTForm.PrintDocument(bPreview, pstSettings)

        Catch err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Reads every WTAX_PRINTFORMAT row into the shared cache as a cls_Param keyed by Code. Also
    ''' records the language and the newest update time that the cache reflects.
    ''' </summary>
    Private Sub LoadFormats()
        Try
            Dim dstTemplates As DataSet = _typConnection.prmParameters.GetParamDataset("WTAX_PRINTFORMAT", True, False)
            Dim lRecordIndex As Integer
            Dim typParam As cls_Param

            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstTemplates)
                Case TrueFalseErrorType.ErrorOccured
                    Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                               _typConnection.dbcConnector.GetErrorException,
                                                               MsgBoxStyle.Critical)
                    Exit Sub
                Case TrueFalseErrorType.False
                    'There are formats to load.
                Case Else
                    ' No rows: the existing cache is kept. When it was never built it stays
                    ' Nothing, so the next constructor call tries again.
                    Exit Sub
            End Select

            'Populate last language ID used to generate the hashtable.
            _lLastLanguageID = _typConnection.chlHandler.Language.CurrentLanguageID

            ' A new table replaces the old one rather than being cleared, so rows removed from the
            ' parameters disappear from the cache. Later rows with a duplicate Code overwrite
            ' earlier ones.
            _hstPrintFormats = New Hashtable

            For lRecordIndex = 0 To dstTemplates.Tables(0).Rows.Count - 1
                typParam = _typConnection.prmParameters.PopulateParam(dstTemplates, lRecordIndex)
                _hstPrintFormats(dstTemplates.Tables(0).Rows(lRecordIndex).Item("Code")) = typParam
            Next
            'find the latest update datetime
            _dteLastUpdated = CType((New DataView(dstTemplates.Tables(0)) With {.Sort = "LastUpdated DESC"}
                                     )(0).Item("LastUpdated"), Date)

        Catch err As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)

        End Try

    End Sub
    ''' <summary>
    ''' Initiates PrintWTForm
    ''' </summary>
    Public Sub New(ByVal typWTForm As cls_WTFormPrintDetail,
                   ByVal typConnection As IConnectionVars)
        Try
            ' Stored first so the Catch block can reach the error handler through it.
            _typConnection = typConnection

            _typDefault_CreditorPayment = New clsDefaultValueVar(typConnection, "CREDITOR_PAYMENT")

            ' Val turns a missing or non-numeric default code into 0, which is then used as the
            ' WTAX_FORMAT parameter ID.
            Dim lWTaxFormat As Long = Val(_typDefault_CreditorPayment.GetValue("DEF_WTAX_FORMAT", EnumReturnValue.Code))
            'Get WTax Format
            _typWTaxFormat = clsParamVar.GetClass(typConnection, "WTAX_FORMAT", ReturnTypes.ID, lWTaxFormat, False)
            ' The suffix selects a template variant. A TextField1 of "B" makes GetHeader look up
            ' "DOCUMENT_HEADER_B"; an empty TextField1 uses the plain codes.
            If _typWTaxFormat.TextField1 <> "" Then
                _sFormatSuffix = "_" & _typWTaxFormat.TextField1
            Else
                _sFormatSuffix = ""
            End If

            _typWTForm = typWTForm
            With _typWTForm
                'Get the company info if it has not been passed.
                If .WithholderAddress Is Nothing Then
                    _typCompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)

                    .WithholderAddress = _typCompanyInfo.PostalAddress

                    ' Countries are printed only when the withholder and the withheld party are in
                    ' different countries.
                    If .WithholderAddress.CountryID <> _typWTForm.WithheldAddress.CountryID Or .WithholderAddress.CountryID <> _typWTForm.WithheldAddress.CountryID Then
                        _bIncludeCountry = True
                    Else
                        _bIncludeCountry = False
                    End If
                End If

            End With

            'Load the formats if they havent been loaded yet
            'or an update has occured.
            If _hstPrintFormats Is Nothing Or _
                _typConnection.chlHandler.Language.CurrentLanguageID <> _lLastLanguageID Then
                ' A missing cache or a language change reloads unconditionally; otherwise the
                ' update check below decides.
                LoadFormats()
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastUpdated, "WTAX_PRINTFORMAT", typConnection) Then
                ' Reloads only when the parameter table has rows newer than the newest LastUpdated
                ' seen at the last load.
                LoadFormats()
            End If

        Catch err As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Builds the single page body once and fans it out into one page per copy name or per pair of
    ''' names. It then collects images and either previews or prints. Returns the pages, or Nothing
    ''' when it exits early on a copy-name error or a cancelled print dialog.
    ''' </summary>
    Private Function PrintDocument(ByVal bPreview As Boolean, pstSettings As PrinterSettings) As String()
        Dim iFooterHeight As Integer
        Dim iHeaderHeight As Integer
        Try
            Dim sFooter As String = ""
            Dim sHeader As String = ""
            Dim sData As String = ""
            ' Empty array so the page slots fill from index 0 for each document.
            ReDim _sPages(-1)

            'get header & footer...
            sHeader = GetHeader(iHeaderHeight)
            ' Order matters: the body is header, then lines, then footer, and the header call also
            ' sets the page height.
            _stbCurrentPage.Append(sHeader)
            _iCurrPageHeight += iHeaderHeight

            sData = GetLines()
            _stbCurrentPage.Append(sData)

            sFooter = GetFooter(iFooterHeight)
            _stbCurrentPage.Append(sFooter)

            'Check whether the form has copy names or is
            'to be printed in duplicates per page.
            Dim dstCopyNames As DataSet = _
                _typConnection.prmParameters.GetParamDataset("WTAX_COPYNAMES", True, True)
            Dim sContent As Text.StringBuilder
            Dim iIndex As Integer

            ' A copy-name table with no rows is not treated as an error. It continues to the
            ' zero-row branch below, which prints one page with %CopyType% blanked.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstCopyNames)
                Case TrueFalseErrorType.True
                    'There should be at least one copy name.
                    'Therefore this should never happen.
                Case TrueFalseErrorType.ErrorOccured
                    Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                               _typConnection.dbcConnector.GetErrorException,
                                                               MsgBoxStyle.Critical)
                    Exit Function

            End Select

            If dstCopyNames.Tables(0).Rows.Count = 0 Then
                ReDim Preserve _sPages(0)
                sContent = New Text.StringBuilder(_stbCurrentPage.ToString)
                sContent.Replace("%CopyType%", "")
                _sPages(0) = sContent.ToString

            Else 'Do we need to print in duplicates per page?
                ' FlagField1 = 1 on the format selects two copies per sheet, filling %CopyType1%
                ' and %CopyType2%; any other value gives one copy per page using %CopyType%.
                If _typWTaxFormat.FlagField1 = 1 Then

                    ' Two copy names per page, so the page count is the ceiling of n/2. For
                    ' example, 5 names give Int(6 / 2) = 3 pages. The last page then has only
                    ' %CopyType1% filled, and %CopyType2% is blanked.
                    For iIndex = 0 To CInt(Int((dstCopyNames.Tables(0).Rows.Count + 1) / 2)) - 1 Step 1
                        ReDim Preserve _sPages(iIndex)
                        sContent = New Text.StringBuilder(_stbCurrentPage.ToString)
                        sContent.Replace(
                            "%CopyType1%", dstCopyNames.Tables(0).Rows(iIndex * 2).Item("Description").ToString)
                        If dstCopyNames.Tables(0).Rows.Count > iIndex * 2 + 1 Then
                            sContent.Replace(
                                "%CopyType2%", dstCopyNames.Tables(0).Rows(iIndex * 2 + 1).Item("Description").ToString)
                        Else
                            sContent.Replace("%CopyType2%", "")
                        End If
                        _sPages(iIndex) = sContent.ToString
                    Next

                Else 'print in seperate pages
                    ' Example: three copy names give three pages, each with a different
                    ' Description in %CopyType%.
                    For iIndex = 0 To dstCopyNames.Tables(0).Rows.Count - 1 Step 1
                        ReDim Preserve _sPages(iIndex)
                        sContent = New Text.StringBuilder(_stbCurrentPage.ToString)
                        sContent.Replace(
                            "%CopyType%", dstCopyNames.Tables(0).Rows(iIndex).Item("Description").ToString)
                        _sPages(iIndex) = sContent.ToString
                    Next
                End If

            End If

            ' Only the first page is scanned for images, since every page comes from the same body
            ' and differs only in copy-name text.
            Call clsPrinting.GetPrintingImages(_sPages(0), _hstImages, _typConnection)

            Dim typPreview As New Print_Preview.PrintPreview(False)

            ' Super users get the preview in editing mode.
            If _typConnection.chlHandler.SecurityObject.IsSuperUser Then typPreview.EditingMode = True

            If bPreview Then
                typPreview.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            Else
                ' A print dialog is shown only when the caller passed no settings; cancelling it
                ' leaves the function before anything is printed.
                If pstSettings Is Nothing Then
                    If typPreview.ShowPrintDialog(pstSettings) <> System.Windows.Forms.DialogResult.OK Then Exit Function
                End If

                typPreview.PrintToPrinter(_sPages, _typConnection.chlHandler.ApplicationObject, pstSettings, _hstImages)

            End If

        Catch err As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)

        End Try

        Return _sPages
    End Function

    ''' <summary>
    ''' Fills the header template with both parties' names, addresses, 13-character ID boxes and the
    ''' form-type check marks. The section height is returned through iSectionHeight.
    ''' </summary>
    Private Function GetHeader(ByRef iSectionHeight As Integer) As String
        Dim sReturn As String = ""
        Try
            Dim stbReturn As New System.Text.StringBuilder
            Dim decHeaderHeight As Decimal
            Dim sAddress As String = ""
            Dim sWithheldAddress As String = ""
            Dim sWithholderTaxID As String = ""
            Dim sWithheldTaxID As String = ""
            Dim typAddress As cls_Address


            With _typWTForm
                typAddress = .WithholderAddress
                ' Address format is "Address, Suburb, State Postcode", with ", Country" appended
                ' when _bIncludeCountry is set.
                sAddress = typAddress.Address & ", " & _
                           typAddress.Suburb & ", " & _
                           typAddress._StateDescription & " " & _
                           typAddress.Postcode
                If _bIncludeCountry Then
                    sAddress = sAddress & ", " & _
                               typAddress._CountryDescription
                End If
                typAddress = Nothing

                typAddress = .WithheldAddress
                sWithheldAddress = sWithheldAddress & _
                                   typAddress.Address & ", " & _
                                   typAddress.Suburb & ", " & _
                                   typAddress._StateDescription & " " & _
                                   typAddress.Postcode
                If _bIncludeCountry Then
                    sWithheldAddress = sWithheldAddress & ", " & _
                                       typAddress._CountryDescription
                End If
                typAddress = Nothing

                ' Passing decHeaderHeight as the page-height argument lets the header template's
                ' NumField2 override the page height; 0 means the template gave none.
                stbReturn.Append(GetReportXML("DOCUMENT_HEADER" & _sFormatSuffix, iSectionHeight, decHeaderHeight))
                If decHeaderHeight > 0 Then _decPageHeight = decHeaderHeight

                ' Values are HTML-encoded because the template is markup, where characters such as
                ' & or < would otherwise break it.
                stbReturn.Replace("%FormNo%", HttpUtility.HtmlEncode(.FormNo))
                stbReturn.Replace("%WrName%", HttpUtility.HtmlEncode(.WithholderName))
                stbReturn.Replace("%WrAddress%", HttpUtility.HtmlEncode(sAddress))

                ' Spaces and hyphens are stripped and 13 spaces appended so each of the 13
                ' Substring calls always has a character. Example: "12-345 678" becomes "12345678"
                ' followed by spaces, so boxes 1 to 8 hold digits and boxes 9 to 13 are blank. IDs
                ' longer than 13 show only their first 13 characters.
                sWithholderTaxID = .WithholderTaxID
                sWithholderTaxID = Replace(sWithholderTaxID, " ", "")
                sWithholderTaxID = Replace(sWithholderTaxID, "-", "")
                sWithholderTaxID = sWithholderTaxID & "             "
                stbReturn.Replace("%WrTaxID1%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(0, 1)))
                stbReturn.Replace("%WrTaxID2%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(1, 1)))
                stbReturn.Replace("%WrTaxID3%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(2, 1)))
                stbReturn.Replace("%WrTaxID4%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(3, 1)))
                stbReturn.Replace("%WrTaxID5%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(4, 1)))
                stbReturn.Replace("%WrTaxID6%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(5, 1)))
                stbReturn.Replace("%WrTaxID7%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(6, 1)))
                stbReturn.Replace("%WrTaxID8%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(7, 1)))
                stbReturn.Replace("%WrTaxID9%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(8, 1)))
                stbReturn.Replace("%WrTaxID10%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(9, 1)))
                stbReturn.Replace("%WrTaxID11%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(10, 1)))
                stbReturn.Replace("%WrTaxID12%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(11, 1)))
                stbReturn.Replace("%WrTaxID13%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(12, 1)))

                stbReturn.Replace("%WdName%", HttpUtility.HtmlEncode(.WithheldName))
                stbReturn.Replace("%WdAddress%", HttpUtility.HtmlEncode(sWithheldAddress))

                ' For a body corporate the withheld party's ID goes into the WdTaxID boxes and the
                ' WdPerID boxes are blank; for any other type the ID goes into WdPerID and WdTaxID
                ' is blank. sWithholderTaxID is reused here as the WdPerID buffer, so the
                ' withholder's boxes must already be filled above.
                If .WithheldType = eWTWithheldType.Body_Corporate Then
                    sWithheldTaxID = .WithheldTaxID
                    sWithheldTaxID = Replace(sWithheldTaxID, " ", "")
                    sWithheldTaxID = Replace(sWithheldTaxID, "-", "")
                    sWithheldTaxID = sWithheldTaxID & "             "
                    sWithholderTaxID = "             "
                Else
                    sWithholderTaxID = .WithheldTaxID
                    sWithholderTaxID = Replace(sWithholderTaxID, " ", "")
                    sWithholderTaxID = Replace(sWithholderTaxID, "-", "")
                    sWithholderTaxID = sWithholderTaxID & "             "
                    sWithheldTaxID = "             "
                End If

                stbReturn.Replace("%WdPerID1%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(0, 1)))
                stbReturn.Replace("%WdPerID2%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(1, 1)))
                stbReturn.Replace("%WdPerID3%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(2, 1)))
                stbReturn.Replace("%WdPerID4%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(3, 1)))
                stbReturn.Replace("%WdPerID5%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(4, 1)))
                stbReturn.Replace("%WdPerID6%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(5, 1)))
                stbReturn.Replace("%WdPerID7%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(6, 1)))
                stbReturn.Replace("%WdPerID8%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(7, 1)))
                stbReturn.Replace("%WdPerID9%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(8, 1)))
                stbReturn.Replace("%WdPerID10%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(9, 1)))
                stbReturn.Replace("%WdPerID11%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(10, 1)))
                stbReturn.Replace("%WdPerID12%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(11, 1)))
                stbReturn.Replace("%WdPerID13%", HttpUtility.HtmlEncode(sWithholderTaxID.Substring(12, 1)))


                stbReturn.Replace("%WdTaxID1%", HttpUtility.HtmlEncode(sWithheldTaxID.Substring(0, 1)))
                stbReturn.Replace("%WdTaxID2%", HttpUtility.HtmlEncode(sWithheldTaxID.Substring(1, 1)))
                stbReturn.Replace("%WdTaxID3%", HttpUtility.HtmlEncode(sWithheldTaxID.Substring(2, 1)))
                stbReturn.Replace("%WdTaxID4%", HttpUtility.HtmlEncode(sWithheldTaxID.Substring(3, 1)))
                stbReturn.Replace("%WdTaxID5%", HttpUtility.HtmlEncode(sWithheldTaxID.Substring(4, 1)))
                stbReturn.Replace("%WdTaxID6%", HttpUtility.HtmlEncode(sWithheldTaxID.Substring(5, 1)))
                stbReturn.Replace("%WdTaxID7%", HttpUtility.HtmlEncode(sWithheldTaxID.Substring(6, 1)))
                stbReturn.Replace("%WdTaxID8%", HttpUtility.HtmlEncode(sWithheldTaxID.Substring(7, 1)))
                stbReturn.Replace("%WdTaxID9%", HttpUtility.HtmlEncode(sWithheldTaxID.Substring(8, 1)))
                stbReturn.Replace("%WdTaxID10%", HttpUtility.HtmlEncode(sWithheldTaxID.Substring(9, 1)))
                stbReturn.Replace("%WdTaxID11%", HttpUtility.HtmlEncode(sWithheldTaxID.Substring(10, 1)))
                stbReturn.Replace("%WdTaxID12%", HttpUtility.HtmlEncode(sWithheldTaxID.Substring(11, 1)))
                stbReturn.Replace("%WdTaxID13%", HttpUtility.HtmlEncode(sWithheldTaxID.Substring(12, 1)))

                ' One of the seven form-type placeholders receives "X" when PNDForm matches it.
                ' Every other placeholder is replaced with an empty string, so no placeholder text
                ' is left on the page.
                If .PNDForm = ePNDForm.ภงด_1ก Then
                    stbReturn.Replace("%PNDForm1a%", HttpUtility.HtmlEncode("X"))
                Else
                    stbReturn.Replace("%PNDForm1a%", HttpUtility.HtmlEncode(""))
                End If

                If .PNDForm = ePNDForm.ภงด_1ก_Expatration Then
                    stbReturn.Replace("%PNDForm1aEx%", HttpUtility.HtmlEncode("X"))
                Else
                    stbReturn.Replace("%PNDForm1aEx%", HttpUtility.HtmlEncode(""))
                End If


                If .PNDForm = ePNDForm.ภงด_2 Then
                    stbReturn.Replace("%PNDForm2%", HttpUtility.HtmlEncode("X"))
                Else
                    stbReturn.Replace("%PNDForm2%", HttpUtility.HtmlEncode(""))
                End If

                If .PNDForm = ePNDForm.ภงด_3 Then
                    stbReturn.Replace("%PNDForm3%", HttpUtility.HtmlEncode("X"))
                Else
                    stbReturn.Replace("%PNDForm3%", HttpUtility.HtmlEncode(""))
                End If

                If .PNDForm = ePNDForm.ภงด_2ก Then
                    stbReturn.Replace("%PNDForm2a%", HttpUtility.HtmlEncode("X"))
                Else
                    stbReturn.Replace("%PNDForm2a%", HttpUtility.HtmlEncode(""))
                End If

                If .PNDForm = ePNDForm.ภงด_3ก Then
                    stbReturn.Replace("%PNDForm3a%", HttpUtility.HtmlEncode("X"))
                Else
                    stbReturn.Replace("%PNDForm3a%", HttpUtility.HtmlEncode(""))
                End If

                If .PNDForm = ePNDForm.ภงด_53 Then
                    stbReturn.Replace("%PNDForm53%", HttpUtility.HtmlEncode("X"))
                Else
                    stbReturn.Replace("%PNDForm53%", HttpUtility.HtmlEncode(""))
                End If

            End With

            sReturn = stbReturn.ToString

        Catch err As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Fills the footer template with the totals, the tax total in words and the payer-type check
    ''' boxes. The section height comes back through iSectionHeight.
    ''' </summary>
    Private Function GetFooter(ByRef iSectionHeight As Integer) As String
        Dim sFooter As String = ""
        Try
            Dim stbReturn As New System.Text.StringBuilder

            stbReturn.Append(GetReportXML("DOCUMENT_FOOTER" & _sFormatSuffix, iSectionHeight))

            With _typWTForm
                ' Amounts go through the connection's number formatter with the "Currency" format
                ' and are inserted without HTML encoding.
                stbReturn.Replace("%TotalPayment%", _typConnection.mlpProcessor.FormatNumber(CDbl(.TotalPaymentAmt), "Currency"))
                stbReturn.Replace("%TotalTax%", _typConnection.mlpProcessor.FormatNumber(CDbl(.TotalTaxAmt), "Currency"))

                stbReturn.Replace("%TotalTaxWords%", HttpUtility.HtmlEncode(clsNumberInWords.Words_Money(.TotalTaxAmt, _typConnection, False)))


                ' Each payer-type placeholder receives "X" only for its own type and is blanked
                ' otherwise.
                If .PayerType = eWTPayerType.At_Source Then
                    stbReturn.Replace("%AtSource%", HttpUtility.HtmlEncode("X"))
                Else
                    stbReturn.Replace("%AtSource%", HttpUtility.HtmlEncode(""))
                End If

                If .PayerType = eWTPayerType.Pay_Every_Time Then
                    stbReturn.Replace("%PayEveryTime%", HttpUtility.HtmlEncode("X"))
                Else
                    stbReturn.Replace("%PayEveryTime%", HttpUtility.HtmlEncode(""))
                End If

                If .PayerType = eWTPayerType.Pay_One_Time Then
                    stbReturn.Replace("%PayOneTime%", HttpUtility.HtmlEncode("X"))
                Else
                    stbReturn.Replace("%PayOneTime%", HttpUtility.HtmlEncode(""))
                End If

                If .PayerType = eWTPayerType.Others Then
                    stbReturn.Replace("%PayOther%", HttpUtility.HtmlEncode("X"))
                Else
                    stbReturn.Replace("%PayOther%", HttpUtility.HtmlEncode(""))
                End If

                ' The free-text payer description is inserted whatever the payer type is.
                stbReturn.Replace("%PayOtherDesc%", HttpUtility.HtmlEncode(.PayerTypeOtherDesc))
            End With

            sFooter = stbReturn.ToString
            Exit Try

        Catch err As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)

        End Try

        Return sFooter

    End Function

    ''' <summary>
    ''' Groups the form's tax lines into printed rows and sums their amounts. It then fills one copy
    ''' of the line template per row with its date, amounts, description and vertical position.
    ''' </summary>
    Private Function GetLines() As String
        Dim sReturn As String = ""
        Dim iHeaderHeight As Integer
        Dim iLineCount As Integer
        Try
            Dim stbReturn As New System.Text.StringBuilder
            Dim sLineXML As String = ""
            Dim iLineLength As Integer
            Dim typParam As cls_Param
            Dim typParamType As New cls_Param
            Dim sTaxDesc As String = ""
            Dim hstLines As New Hashtable
            Dim hstLinesPosition As New Hashtable
            Dim sLineIndex As String = ""
            Dim typLine As cls_WTFormPrintLine

            ' Start Y for stacked rows. It is the position of the WTAX_TYPE parameter found by
            ' NumField1 equal to the Others tax type, read from the column that GetLinePosition
            ' selects for the current format.
            iLineLength = GetLinePosition(clsParamVar.GetClass(_typConnection, "WTAX_TYPE", ReturnTypes.NumField1, eWTTaxType.Others, False))
            ' iHeaderHeight here holds the line template's section height, used as the spacing
            ' between stacked rows.
            sLineXML = GetReportXML("LINE_DETAILS" & _sFormatSuffix, iHeaderHeight)

            For Each typTaxLine As cls_FMS_WithholdingTax In _typWTForm.WTLines
                'Get the earnings ParamClass object
                typParam = clsParamVar.GetClass(_typConnection, "WTAX", ReturnTypes.ID, typTaxLine.TaxID, False)
                typParamType = clsParamVar.GetClass(_typConnection, "WTAX_TYPE", ReturnTypes.ID, typParam.NumField2, False)

                'assign line heading
                If typParamType.ID = 0 Or typParamType.NumField1 = 15.0 Then
                    sLineIndex = "O" & typParam.ID.ToString
                Else
                    sLineIndex = typParamType.NumField1.ToString
                End If

                typLine = CType(hstLines.Item(sLineIndex), cls_WTFormPrintLine)
                If typLine Is Nothing Then
                    typLine = New cls_WTFormPrintLine
                    typLine.WTLineType = typParamType
                    typLine.TaxID = typTaxLine.TaxID
                    typLine.PaymentAmount = CDec(typTaxLine.PaymentAmount)
                    typLine.TaxAmount = CDec(typTaxLine.WTAmount)
                    typLine.DatePaid = _typWTForm.DatePaid

                Else
                    ' Later lines with the same key add to the totals, while the first line's
                    ' TaxID stays on the row.
                    typLine.PaymentAmount += typTaxLine.PaymentAmount
                    typLine.TaxAmount += typTaxLine.WTAmount

                End If

                hstLines.Item(sLineIndex) = typLine

            Next

            If Not IsNothing(hstLines) Then
                'show values
                For Each sLineIndex In hstLines.Keys
                    typLine = CType(hstLines.Item(sLineIndex), cls_WTFormPrintLine)
                    ' Stacked lines beyond the sixth are skipped; fixed-position lines still print.
                    If iLineCount > 5 AndAlso (typLine.WTLineType.ID = 0 Or typLine.WTLineType.NumField1 = 15.0) Then Continue For

                    ' Earlier copies no longer contain any placeholders, so the Replace calls on
                    ' the whole builder only change the copy just appended.
                    stbReturn.Append(sLineXML)

                    With typLine
                        stbReturn.Replace("%DatePaid%", _typConnection.mlpProcessor.FormatDate(.DatePaid, "DATE_Short"))
                        stbReturn.Replace("%PaymentAmt%", _typConnection.mlpProcessor.FormatNumber(CDbl(.PaymentAmount), "Currency"))
                        stbReturn.Replace("%TaxAmt%", _typConnection.mlpProcessor.FormatNumber(CDbl(.TaxAmount), "Currency"))

                        ' Stacked rows show their tax description and take the running Y position,
                        ' which then moves down by one line height. For example, a start of 120
                        ' and a line height of 6 give 120, 126, 132. Fixed rows leave the
                        ' description blank and use their type's own position.
                        If .WTLineType.ID = 0 Or .WTLineType.NumField1 = 15.0 Then
                            sTaxDesc = _typConnection.prmParameters.GetParamClass("WTAX", .TaxID).Description
                            stbReturn.Replace("%TaxDesc%", HttpUtility.HtmlEncode(sTaxDesc))
                            stbReturn.Replace("%LineY1%", CStr(iLineLength))
                            iLineLength += iHeaderHeight
                            iLineCount += 1

                            ' After the sixth stacked line, later stacked keys are skipped at the
                            ' top of the loop, while fixed-position ones are still printed.
                        Else
                            stbReturn.Replace("%TaxDesc%", HttpUtility.HtmlEncode(""))
                            stbReturn.Replace("%LineY1%", CStr(GetLinePosition(.WTLineType)))
                        End If
                    End With

                Next
            End If

            sReturn = stbReturn.ToString
        Catch err As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Picks which numeric field of a line-type parameter holds the row's Y position, according to
    ''' the format's NumField1: 1 to 4 select NumField3 to NumField6, and any other value selects
    ''' NumField2. Example: a format with NumField1 3 reads NumField5. An exception yields 0.
    ''' </summary>
    Private Function GetLinePosition(ByVal typWTLineType As cls_Param) As Decimal
        Dim decReturn As Decimal

        Try
            With typWTLineType
                Select Case _typWTaxFormat.NumField1
                    Case 1 'each form box represents X number of $10's.
                        decReturn = .NumField3
                    Case 2 'each form box represents X number of $100's.
                        decReturn = .NumField4
                    Case 3 'each form box represents X number of $1000's.
                        decReturn = .NumField5
                    Case 4 'each form box represents X number of $10000's.
                        decReturn = .NumField6
                    Case Else
                        decReturn = .NumField2
                End Select
            End With
            Exit Try

        Catch err As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)

        End Try

        Return decReturn
    End Function

    'Procedure which returns the specific report XML & Default Sizing from 
    'The Parameters.
    Private Function GetReportXML(ByVal sReportName As String, ByRef iSectionHeight As Integer, Optional ByRef iPageHeight As Integer = 0) As String
        Dim sReturn As String = ""
        Dim typParam As cls_Param

        Try
            ' The template text is TextField4, the section height NumField1 and the page height
            ' NumField2. A missing code returns an empty string and leaves both ByRef heights
            ' unchanged. If the cache was never loaded, the lookup throws and the handler reports
            ' it before the empty string is returned.
            typParam = CType(_hstPrintFormats.Item(sReportName), cls_Param)

            If Not typParam Is Nothing Then
                With typParam
                    sReturn = .TextField4
                    iSectionHeight = CInt(.NumField1)
                    iPageHeight = CInt(.NumField2)
                End With
            End If

        Catch err As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)

        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Counts how many lines sStr takes when it is cut at each sStrChar or every iMaxLength
    ''' characters, whichever comes first. Example with no separator and iMaxLength 4: "abcdefghij"
    ''' counts "abcd", "efgh", then "ij", which is shorter than 4 and ends the loop, giving 3. An
    ''' empty string gives 0.
    ''' </summary>
    Private Function GetNumberLines(ByVal sStr As String, ByVal sStrChar As String, ByVal iMaxLength As Integer) As Integer
        Dim iReturn As Integer = 0
        Try
            Dim iPos As Integer = 0

            Do Until Len(sStr) <= 0
                iPos = InStr(sStr, sStrChar)
                If iPos = 0 Then iPos = iMaxLength
                If iPos > iMaxLength Then iPos = iMaxLength
                ' Keeps the cut inside the string when the remaining text is shorter than the cut
                ' point.
                If iPos > Len(sStr) Then iPos = Len(sStr) + 1

                iReturn += 1
                If Len(sStr) < iMaxLength Then Exit Do

                sStr = Mid(sStr, iPos + 1)
            Loop
        Catch err As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
            Return iReturn
        End Try

        Return iReturn

    End Function

    ''' <summary>
    ''' Returns where the first line of sStr ends: at the first sStrChar, or at the end of the
    ''' string when there is none, with iIncPos set to 1. When that position is past iMaxLength, it
    ''' breaks at the last space within the first iMaxLength characters and sets iIncPos to 0.
    ''' Example: "hello world again" with max 12 and no separator returns 12, the space after
    ''' "world". With no space in range it returns 0.
    ''' </summary>
    Private Function GetEndLine(ByVal sStr As String, ByVal sStrChar As String, ByVal iMaxLength As Integer, ByRef iIncPos As Integer) As Integer
        Dim iReturn As Integer

        Try
            iReturn = InStr(sStr, sStrChar)
            If iReturn > Len(sStr) Or iReturn = 0 Then iReturn = Len(sStr)

            If iReturn > iMaxLength Then
                iReturn = iMaxLength
                iIncPos = 0
                iReturn = InStrRev(Left(sStr, iMaxLength), " ")
            Else
                iIncPos = 1
            End If

            If iReturn < 0 Then iReturn = 0


        Catch err As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
            Return iReturn
        End Try

        Return iReturn

    End Function

End Class
