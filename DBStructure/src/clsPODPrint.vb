' Builds proof-of-delivery pages from an XML report layout and shows them in a print preview.
' PrintPOD either prints one POD or finds every POD tied to a consignment and runs PrintAPOD for
' each. PrintAPOD loads the POD, driver, condition and company details into shared fields, then
' adds a heading and pallet/carton count lines for each linked consignment through AddtoCurrPage.
' AddtoCurrPage uses fncGetXMLSection to cut sections and their heights out of the layout and
' starts new pages as needed. All state is held in shared fields, so pages from several PODs build
' up across calls until _bLastDoc lets PrintDocument fill in page totals and show the preview.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsPODPrint
    ''' <summary>
    ''' Set only by PrintPOD; every other method uses it for database access and error reporting, so
    ''' it must be assigned before any of them runs.
    ''' </summary>
    Private Shared _typConnection As IConnectionVars
    ''' <summary>
    ''' Finished page XML, one element per page; the last element is written each time a page is
    ''' closed with "&lt;/REPORT&gt;".
    ''' </summary>
    Private Shared _sPages() As String
    ''' <summary>
    ''' XML of the page being built; placeholders are replaced in it right after each section is
    ''' appended.
    ''' </summary>
    Private Shared _sCurrPage As String
    ''' <summary>
    ''' Page capacity, read from the height attribute of the REPORT section; stays 0 until the first
    ''' page is started.
    ''' </summary>
    Private Shared _iPageHeight As Integer
    ''' <summary>
    ''' Footer height, read once from the layout on the first page and again whenever a footer is
    ''' appended, so page-break tests can leave room for it.
    ''' </summary>
    Private Shared _iFooterHeight As Integer
    Private Shared _iLineCounter As Integer
    ''' <summary>
    ''' Full layout XML, loaded only when the first page of a run is started.
    ''' </summary>
    Private Shared _sXMLReportDefinition As String
    Private Shared _sXMLReport As String
    Private Shared _sCompanyInfoAddress As String
    Private Shared _sDeliveredBy As String
    Private Shared _sDeliveredDate As String
    Private Shared _sReceivedBy As String
    Private Shared _sRcvCondition As String
    Private Shared _lConsignmentID As Long = 0
    Private Shared _lCNLineItem As Long = 0
    ''' <summary>
    ''' POD currently being printed; AddtoCurrPage reads its ID and signature image when it builds
    ''' headers.
    ''' </summary>
    Private Shared _typTMSPOD As New cls_TMS_POD
    'Page number
    Private Shared _iPageNumber As Integer = 0
    ''' <summary>
    ''' Running height of the current page, summed from the heights of the sections appended to it.
    ''' </summary>
    Private Shared _iCurrPageHeight As Integer = 0
    ''' <summary>
    ''' Images passed to the preview, keyed by name; each POD adds its own signature entry.
    ''' </summary>
    Private Shared _hstImages As New Hashtable
    ''' <summary>
    ''' Starts True, so a single PrintAPOD call flushes its pages; PrintPOD sets it False and turns
    ''' it True again only for the last POD in its loop.
    ''' </summary>
    Private Shared _bLastDoc As Boolean = True
    ''' <summary>
    ''' Set by fncGetXMLSection to the height of the section it last extracted; it keeps its old
    ''' value when a section has no readable height.
    ''' </summary>
    Private Shared _iXMLSectionHeight As Integer = 0
    Private Shared _iXMLReportX As Integer = 0

#Region "PODPrint"
    ''' <summary>
    ''' Returns the result of the last PrintAPOD call, or False when no POD is found or an error is
    ''' caught, since bReturn is never set on those paths.
    ''' </summary>
    Public Shared Function PrintPOD(ByVal lPODID As Long, ByVal lConsignmentID As Long,
                                        ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean

        Try
            Dim sSQL As String
            Dim dstGetData As DataSet
            Dim intRowNo As Integer = -1

            _typConnection = typConnection
            sSQL = ""

            ' A positive POD ID skips the consignment lookup and prints just that POD. _bLastDoc
            ' is not reset here, so that call flushes only if the flag is already True.
            If lPODID > 0 Then
                Return PrintAPOD(lPODID)
            End If

            ' Item lines are joined only when the consignment has no POD of its own, so ISNULL
            ' gives the consignment's POD in that case and the item lines' PODs otherwise. For
            ' example, a consignment PODID of 0 with item lines signed on PODs 7 and 8 gives two
            ' rows.
            sSQL = " SELECT DISTINCT ISNULL(TMS_CNItemLine.PODID, TMS_Consignment.PODID) AS PODID "
            sSQL &= " FROM "
            sSQL &= "     TMS_Consignment "
            sSQL &= " LEFT JOIN TMS_ConsignmentLine on TMS_ConsignmentLine.ConsignmentID = TMS_Consignment.ID AND TMS_Consignment.PODID = 0 "
            sSQL &= " LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ConsignmentLineID = TMS_ConsignmentLine.ID "
            sSQL &= " WHERE TMS_Consignment.ID = " & lConsignmentID & " AND (TMS_Consignment.PODID > 0 OR TMS_CNItemLine.PODID > 0) "
            sSQL &= " GROUP BY TMS_CNItemLine.PODID, TMS_Consignment.PODID "

            dstGetData = _typConnection.dbcConnector.GetDataSet(sSQL)
            intRowNo = 0
            ' Resetting the page number makes the first PrintAPOD start a new page set and reload
            ' the layout, so pages from an earlier run are dropped.
            _iPageNumber = 0
            _bLastDoc = False

            If _typConnection.dbcConnector.DatasetIsEmpty(dstGetData) = TrueFalseErrorType.True Then
                Return False
            Else
                For Each drwData As DataRow In dstGetData.Tables(0).Rows
                    intRowNo += 1
                    ' With 3 rows, intRowNo reaches 3 only on the last row, so only the third
                    ' PrintAPOD flushes the pages that all three built up.
                    If intRowNo = dstGetData.Tables(0).Rows.Count Then
                        _bLastDoc = True
                    End If
                    lPODID = CLng(drwData.Item("PODID"))
                    bReturn = PrintAPOD(lPODID)
                Next
            End If

        Catch excError As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bReturn

    End Function

    ''' <summary>
    ''' Does not assign _typConnection, so a PrintPOD call must already have set the shared
    ''' connection.
    ''' </summary>
    Public Shared Function PrintPODToPrinter(ByVal lPODID As Long, ByVal lConsignmentID As Long, ByVal pstSettings As System.Drawing.Printing.PrinterSettings) As Boolean
        Try
            Return PrintAPOD(lPODID, pstSettings)

        Catch excError As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Adds pages for one POD to the shared page set and calls PrintDocument only when _bLastDoc is
    ''' True. Returns False if no consignment links to the POD or if an exception is caught.
    ''' </summary>
    Private Shared Function PrintAPOD(ByVal lPODID As Long, Optional pstSettings As System.Drawing.Printing.PrinterSettings = Nothing) As Boolean
        Try
            Dim sSQL As String = ""
            Dim prvPreview As Print_Preview.PrintPreview = New Print_Preview.PrintPreview(False)
            Dim hshFillVariables As Hashtable = New Hashtable
            Dim dstGetData As DataSet
            Dim dstLines As DataSet
            Dim cnsConsignment As cls_TMS_Consignment = New cls_TMS_Consignment
            Dim drvDriver As cls_TMS_Driver = New cls_TMS_Driver
            Dim iNoCartons As Integer = 0
            Dim iNoPallets As Integer = 0
            Dim lConsignmentID As Long


            'Get the Pod items
            _typTMSPOD = clsTMSPOD.GetTMSPOD("WHERE ID = " & lPODID, _typConnection, True, True)

            'Get the driver name and time passenger for POD
            drvDriver = clsDriver.GetTMS_Driver(_typTMSPOD.DriverID, _typConnection)
            _sDeliveredBy = drvDriver.FirstName & " " & drvDriver.Surname
            ' Day/month/two-digit year, then 12-hour time with AM/PM; this text fills the
            ' %DeliveredDate% placeholder in each header.
            _sDeliveredDate = Format(_typTMSPOD.DateSigned, "dd/MM/yy  h:mm tt")
            _sReceivedBy = _typTMSPOD.ReceivedBy

            sSQL = "SELECT Description FROM Param Where ID = " & _
                        _typTMSPOD.ConditionID
            dstGetData = _typConnection.dbcConnector.GetDataSet(sSQL)

            ' If the condition ID has no Param row, the condition is printed as empty text.
            If _typConnection.dbcConnector.DatasetIsEmpty(dstGetData) = TrueFalseErrorType.False Then
                _sRcvCondition = dstGetData.Tables(0).Rows(0).Item(0)
            Else
                _sRcvCondition = ""
            End If

            'Establish the Company info for the reports
            subCompanyInfo()

            ' Setting the height to a full page makes the first consignment's page-break test
            ' succeed once _iPageHeight is known, so each later POD in a run starts on a new page.
            ' On the very first call _iPageHeight is 0, and the first page is started only because
            ' _iPageNumber is 0.
            _iCurrPageHeight = 0
            _iCurrPageHeight = _iPageHeight

            ' Finds consignments tied to this POD, either directly or through their item lines.
            ' Consignments that already have a POD of their own are matched only on that POD.
            sSQL = " SELECT TMS_Consignment.Consignment_Number, TMS_Consignment.ID AS ConsignmentID"
            sSQL &= " FROM "
            sSQL &= "     TMS_Consignment "
            sSQL &= " LEFT JOIN TMS_ConsignmentLine on TMS_ConsignmentLine.ConsignmentID = TMS_Consignment.ID AND TMS_Consignment.PODID = 0 "
            sSQL &= " LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ConsignmentLineID = TMS_ConsignmentLine.ID "
            sSQL &= " WHERE (TMS_Consignment.PODID = " & lPODID & " OR TMS_CNItemLine.PODID = " & lPODID & ") "
            sSQL &= " GROUP BY TMS_Consignment.Consignment_Number, TMS_Consignment.ID "

            dstGetData = _typConnection.dbcConnector.GetDataSet(sSQL)

            If _typConnection.dbcConnector.DatasetIsEmpty(dstGetData) = TrueFalseErrorType.True Then
                Return False
            Else
                For Each drwData As DataRow In dstGetData.Tables(0).Rows
                    lConsignmentID = CLng(drwData.Item("ConsignmentID"))
                    cnsConsignment = clsConsignment.GetConsignment(lConsignmentID, _typConnection, False, False)
                    ' Page break when the section would not fit with the footer and a 40-unit
                    ' margin. Example: page 1000, footer 100, current 870 gives 1010 > 1000, so a
                    ' spacer closes out the old page and a new header starts.
                    If _iCurrPageHeight + _iFooterHeight + 40 > _iPageHeight And _iPageHeight > 0 Then
                        If _iPageNumber > 0 Then AddtoCurrPage("<SPACE_1LINE>", True)
                        AddtoCurrPage("<HEADER>")
                    End If

                    AddtoCurrPage("<CONS_HEAD>")
                    ' The replace runs over the whole page, but earlier headings were already
                    ' filled, so only the heading just added still holds the placeholder.
                    _sCurrPage = _sCurrPage.Replace("%Consignment_Reference%", cnsConsignment.Consignment_Reference)

                    iNoCartons = 0
                    ' Cartons are lines whose commodity Param has FlagField1 not equal to 1. If
                    ' the consignment itself carries this POD, the line Items are summed;
                    ' otherwise item lines signed on this POD are counted. Example: consignment
                    ' PODID 0 with three item lines on POD 7 gives 3 when POD 7 is printed.
                    sSQL = "SELECT "
                    sSQL &= "	CASE WHEN TMS_Consignment.PODID = " & lPODID & " THEN "
                    sSQL &= "		SUM(ConsignmentLine.Items) "
                    sSQL &= "	ELSE "
                    sSQL &= "		COUNT(ConsignmentItem.ID) "
                    sSQL &= "	END AS NumItems "
                    sSQL &= "From "
                    sSQL &= "	TMS_Consignment "
                    sSQL &= "INNER JOIN TMS_ConsignmentLine ConsignmentLine ON ConsignmentLine.ConsignmentID  = TMS_Consignment.ID "
                    sSQL &= "LEFT JOIN TMS_CNItemLine AS ConsignmentItem ON ConsignmentItem.ConsignmentLineID = ConsignmentLine.ID AND TMS_Consignment.PODID <> " & lPODID & " "
                    sSQL &= "LEFT JOIN Param AS P_Commodity on P_Commodity.ID = ConsignmentLine.CommodityID  "
                    sSQL &= "WHERE  TMS_Consignment.ID = " & lConsignmentID
                    sSQL &= "       AND  P_Commodity.FlagField1 <> 1 "
                    sSQL &= "		AND (ConsignmentItem.PODID =  " & lPODID & " OR TMS_Consignment.PODID = " & lPODID & ") "
                    sSQL &= "GROUP BY TMS_Consignment.PODID "

                    dstLines = _typConnection.dbcConnector.GetDataSet(sSQL)
                    ' On a query error the error is reported and the count stays 0; an empty
                    ' result also leaves 0, so no line is printed.
                    Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstLines)
                        Case TrueFalseErrorType.Error
                            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Case TrueFalseErrorType.False
                            If Not IsDBNull(dstLines.Tables(0).Rows(0).Item("NumItems")) Then
                                iNoCartons = CInt(dstLines.Tables(0).Rows(0).Item("NumItems"))
                            End If
                    End Select

                    ' The same counting rule as for cartons, limited to commodities whose
                    ' FlagField1 is 1.
                    iNoPallets = 0
                    sSQL = "SELECT "
                    sSQL &= "	CASE WHEN TMS_Consignment.PODID = " & lPODID & " THEN "
                    sSQL &= "		SUM(ConsignmentLine.Items) "
                    sSQL &= "	ELSE "
                    sSQL &= "		COUNT(ConsignmentItem.ID) "
                    sSQL &= "	END AS NumPallets "
                    sSQL &= "From "
                    sSQL &= "	TMS_Consignment "
                    sSQL &= "INNER JOIN TMS_ConsignmentLine ConsignmentLine ON ConsignmentLine.ConsignmentID  = TMS_Consignment.ID "
                    sSQL &= "LEFT JOIN TMS_CNItemLine AS ConsignmentItem ON ConsignmentItem.ConsignmentLineID = ConsignmentLine.ID AND TMS_Consignment.PODID <> " & lPODID & " "
                    sSQL &= "LEFT JOIN Param AS P_Commodity on P_Commodity.ID = ConsignmentLine.CommodityID  "
                    sSQL &= "WHERE  TMS_Consignment.ID = " & lConsignmentID
                    sSQL &= "       AND  P_Commodity.FlagField1 = 1 "
                    sSQL &= "		AND (ConsignmentItem.PODID =  " & lPODID & " OR TMS_Consignment.PODID = " & lPODID & ") "
                    sSQL &= "GROUP BY TMS_Consignment.PODID "

                    dstLines = _typConnection.dbcConnector.GetDataSet(sSQL)
                    Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstLines)
                        Case TrueFalseErrorType.Error
                            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Case TrueFalseErrorType.False
                            If Not IsDBNull(dstLines.Tables(0).Rows(0).Item("NumPallets")) Then
                                iNoPallets = CInt(dstLines.Tables(0).Rows(0).Item("NumPallets"))
                            End If
                    End Select

                    ' Each CONS_LINE is filled right after it is appended, so the pallet and
                    ' carton lines each get their own %Item% and %Number% values; pallets always
                    ' print first.
                    If iNoPallets > 0 Then
                        AddtoCurrPage("<CONS_LINE>")
                        _sCurrPage = _sCurrPage.Replace("%Item%", "PALLET")
                        _sCurrPage = _sCurrPage.Replace("%Number%", iNoPallets)
                    End If
                    If iNoCartons > 0 Then
                        AddtoCurrPage("<CONS_LINE>")
                        _sCurrPage = _sCurrPage.Replace("%Item%", "CARTON")
                        _sCurrPage = _sCurrPage.Replace("%Number%", iNoCartons)
                    End If

                    AddtoCurrPage("<SPACE_1LINE>")

                Next
            End If

            ' Appends the footer and stores the current page, closed, in the last slot. When this
            ' is not the last POD, _iPageNumber keeps counting so the next POD's pages follow on.
            AddtoCurrPage("<FOOTER>", False, True)

            If _bLastDoc Then
                PrintDocument(True)
                _iPageNumber = 0
            End If
            Return True

        Catch excError As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Appends a named layout section to the current page. A HEADER request, or any request while
    ''' no page exists, first closes the current page and starts a new one with a filled-in header.
    ''' A FOOTER request or the final-page flag stores the page into _sPages. Returns False only
    ''' when an exception is caught.
    ''' </summary>
    Private Shared Function AddtoCurrPage(ByVal sSectionName As String, _
                                    Optional ByVal bNewPage As Boolean = False, _
                                    Optional ByVal bFinalPage As Boolean = False) As Boolean

        Try
            Dim dstGetData As DataSet = New DataSet
            Dim sValue As String = ""
            Dim sImageName As String = ""

            If sSectionName = "<HEADER>" Or _iPageNumber = 0 Then

                If _iPageNumber > 0 Then
                    'closethe report tag.
                    _sPages(_sPages.Length - 1) = _sCurrPage.ToString & "</REPORT>"
                    'Make the _spages array one bigger
                    ReDim Preserve _sPages(_sPages.Length)
                End If

                'Reset the current page and height
                _sCurrPage = ""
                _iCurrPageHeight = 0

                If _iPageNumber = 0 Then
                    ' Gives exactly one slot for the first page and discards any pages from an
                    ' earlier run.
                    ReDim _sPages(0)
                    'Get the report layout
                    clsPrinting.GetPrintingData("TMS_POD", dstGetData, sValue, _hstImages, _typConnection, Nothing, 0)
                    _sXMLReportDefinition = sValue
                    'Extract the footer (cannot be multiple page)
                    fncGetXMLSection("<FOOTER>", _sXMLReportDefinition) 'Get the report Design
                    _iFooterHeight = _iXMLSectionHeight
                End If

                ' For "report", fncGetXMLSection returns only up to the first '>', so this opens
                ' the page's root element, which is closed with "</REPORT>" when the page is
                ' stored.
                _sCurrPage = fncGetXMLSection("<REPORT>", _sXMLReportDefinition)
                _iPageHeight = _iXMLSectionHeight

                'extract the header section and add to the current page
                _sCurrPage &= fncGetXMLSection("<HEADER>", _sXMLReportDefinition)
                _iCurrPageHeight += _iXMLSectionHeight

                _iPageNumber += 1


                _sCurrPage = _sCurrPage.Replace("%PageNo%", _iPageNumber)
                _sCurrPage = _sCurrPage.Replace("%CompanyInfoAddress%", _sCompanyInfoAddress)


                _sCurrPage = _sCurrPage.Replace("%DeliveredBy%", _sDeliveredBy)
                _sCurrPage = _sCurrPage.Replace("%DeliveredDate%", _sDeliveredDate)
                _sCurrPage = _sCurrPage.Replace("%ReceivedBy%", _sReceivedBy)
                _sCurrPage = _sCurrPage.Replace("%RcvCondition%", _sRcvCondition)

                'Add the pod signature if there is one
                sImageName = "SIGNATURE_" & _typTMSPOD.ID

                ' Gives each POD's signature a unique image name, so several PODs in one preview
                ' keep separate images in _hstImages.
                _sCurrPage = _sCurrPage.Replace("SIGNATURE_%PODID%", sImageName)
                _hstImages(sImageName) = _typTMSPOD.SignatureImage

                'Just adding the header.
                If sSectionName = "<HEADER>" Then Return True
            End If

            ' The footer height is refreshed here so later page-break tests use the footer's
            ' current height.
            If sSectionName = "<FOOTER>" And _iPageNumber > 0 Then
                'extract the footer section and add to the current page
                _sCurrPage &= fncGetXMLSection("<FOOTER>", _sXMLReportDefinition)
                _iCurrPageHeight += _iXMLSectionHeight
                _iFooterHeight = _iXMLSectionHeight
                If Not bFinalPage Then Return True
            End If

            ' The final-page path stores the page without appending sSectionName, so the section
            ' is not added a second time.
            If bFinalPage Then
                'closethe report tag.
                If _sPages.Length > 0 Then _sPages(_sPages.Length - 1) = _sCurrPage.ToString & "</REPORT>"
                Return True
            End If

            _sCurrPage &= fncGetXMLSection(sSectionName, _sXMLReportDefinition)
            _iCurrPageHeight += _iXMLSectionHeight

            Return True

        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Matches case-insensitively from the first "&lt;name" to the end of the last "/name&gt;",
    ''' except REPORT, which ends at the first '&gt;' in the whole layout. Missing tags make
    ''' Substring throw; the error is then reported and an empty string is returned.
    ''' </summary>
    Private Shared Function fncGetXMLSection(ByVal sSectionName As String, ByVal sInXML As String) As String
        Dim sReturnXML As String = ""

        Try
            Dim intStartTagPosition As Integer = -1
            Dim intEndTagPosition As Integer = -1
            Dim intCount As Integer = 0
            Dim sTagName As String = ""
            Dim sLowerCaseXML As String
            Dim sHeight As String = ""

            sLowerCaseXML = sInXML.ToLower
            sSectionName = sSectionName.Replace("<", "")
            sSectionName = sSectionName.Replace("</", "")
            sSectionName = sSectionName.Replace(">", "")
            sSectionName = sSectionName.ToLower

            'Find the start tag
            sTagName = "<" & sSectionName
            intStartTagPosition = sLowerCaseXML.IndexOf(sTagName)

            'Find the end tag
            If sSectionName = "report" Then
                intEndTagPosition = sLowerCaseXML.IndexOf(">") + 1
            Else
                sTagName = "/" & sSectionName & ">"
                intEndTagPosition = sLowerCaseXML.LastIndexOf(sTagName)
                ' A missing end tag leaves -1 here, so intCount goes negative and Substring throws
                ' into the handler below.
                If intEndTagPosition > 0 Then intEndTagPosition += sTagName.Length
            End If

            'Find the length of the section
            intCount = intEndTagPosition - intStartTagPosition

            'Extract the section from the current report
            sReturnXML = sInXML.Substring(intStartTagPosition, intCount)

            sLowerCaseXML = sReturnXML.ToLower
            ' The height is read only when "height=" appears before the first '>', meaning it must
            ' be in the section's opening tag.
            intStartTagPosition = sLowerCaseXML.IndexOf("height=")
            intEndTagPosition = sLowerCaseXML.IndexOf(">")

            If intStartTagPosition > 0 And intStartTagPosition < intEndTagPosition Then
                ' Skips the 8 characters of `height="` and takes 5 more. For height="1050" this
                ' gives `1050"`, and cutting at the quote leaves 1050. A value of five or more
                ' digits has no quote within those 5 characters, so the next Substring throws into
                ' the outer handler.
                sHeight = sLowerCaseXML.Substring(intStartTagPosition + 8, 5)
                intEndTagPosition = sHeight.IndexOf("""")
                sHeight = sHeight.Substring(0, intEndTagPosition)
                Try
                    ' A non-numeric height is ignored, leaving the previous section's height in
                    ' place.
                    _iXMLSectionHeight = CInt(sHeight)
                Catch exErr As Exception

                End Try
            End If

        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sReturnXML

    End Function

    ''' <summary>
    ''' Builds a multi-line company block from the company's operation address: name, street
    ''' address, suburb, then the state and country descriptions from Param. The result fills
    ''' %CompanyInfoAddress% in each header.
    ''' </summary>
    Private Shared Sub subCompanyInfo()
        Try
            Dim sSQL As String = ""
            Dim addAddress As cls_Address = New cls_Address
            ' Starts as a single space, so when no Param row is found the "> " "" test below
            ' leaves the state out; an empty description is also left out.
            Dim sState As String = " "
            Dim sCountry As String = " "
            Dim dstGetData As DataSet
            Dim lAddressID As Long = 0
            Dim cpiCompanyInfo As cls_CompanyInfo

            cpiCompanyInfo = clsCompanyInfo.GetCompanyInfo(_typConnection)

            lAddressID = cpiCompanyInfo.OperationAddressID
            clsAddress.GetAddress(_typConnection, lAddressID, addAddress)

            sSQL = "SELECT Description FROM Param WHERE ID = " & addAddress.StateID
            dstGetData = _typConnection.dbcConnector.GetDataSet(sSQL)
            If _typConnection.dbcConnector.DatasetIsEmpty(dstGetData) = TrueFalseErrorType.False Then
                sState = dstGetData.Tables(0).Rows(0).Item(0)
            End If

            sSQL = "SELECT Description FROM Param WHERE ID = " & addAddress.CountryID
            dstGetData = _typConnection.dbcConnector.GetDataSet(sSQL)
            If _typConnection.dbcConnector.DatasetIsEmpty(dstGetData) = TrueFalseErrorType.False Then
                sCountry = dstGetData.Tables(0).Rows(0).Item(0)
            End If

            _sCompanyInfoAddress = cpiCompanyInfo.Name & vbCrLf
            _sCompanyInfoAddress &= addAddress.Address & vbCrLf
            _sCompanyInfoAddress &= addAddress.Suburb & vbCrLf
            If sState > " " Then
                _sCompanyInfoAddress &= sState & vbCrLf
            End If
            If sCountry > " " Then
                _sCompanyInfoAddress &= sCountry & vbCrLf
            End If


        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces %NumPages% on every page with the total page count, so a 3-page run shows 3 on each
    ''' page. It then loads images and opens the preview, and returns the updated page array.
    ''' </summary>
    Private Shared Function PrintDocument(ByVal bPreview As Boolean) As String()
        Try
            Dim sbReport As Text.StringBuilder = New System.Text.StringBuilder()
            Dim ipgPage As Integer

            For ipgPage = 0 To _sPages.Length - 1
                sbReport = New Text.StringBuilder(_sPages(ipgPage))
                sbReport.Replace("%NumPages%", _sPages.Length)
                _sPages(ipgPage) = sbReport.ToString
            Next

            ' After the loop, sbReport holds only the last page's text, so images are gathered
            ' from that page.
            clsPrinting.GetPrintingImages(sbReport.ToString, _hstImages, _typConnection)
            Dim prvPreview As Print_Preview.PrintPreview = New Print_Preview.PrintPreview(False)

            If _typConnection.chlHandler.SuppressMessages Then
                Print_Preview.PrintPreview.SuppressErrors = True
            End If

            If bPreview Then
                ' Super users get the preview in editing mode; other users get a read-only
                ' preview.
                If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
                    prvPreview.EditingMode = True
                End If
                prvPreview.PrintPreview(_sPages, _typConnection.chlHandler.ApplicationObject, _hstImages, Nothing)
            End If

            If Print_Preview.PrintPreview.ErrorException IsNot Nothing Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Print_Preview.PrintPreview.ErrorException, MsgBoxStyle.Critical)
            End If
            ' The error is cleared whether or not it was reported, so the next preview starts with
            ' no pending error.
            Print_Preview.PrintPreview.ErrorException = Nothing


        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return _sPages
    End Function
#End Region

End Class
