' Builds a customer price-list report and opens it in a print preview. The parameterless
' PrintPriceList shows a dialog that collects the customer, dates, column choices and report
' group, then passes them to the parameterized overload. That overload fills placeholder values,
' fetches the layout XML and dataset through clsPrinting.GetPrintingData, and stamps the user and
' print time into the layout. It then strips unwanted columns through GetXMLReport_RemoveFields
' before previewing. Exceptions in each method are passed to the connection's error handler.
Imports LANTAVIA.Interfaces

Public Class CustomerPricingPrinting
    ''' <summary>
    ''' Connection services used by every method; it is set once in the constructor.
    ''' </summary>
    Private _typConnection As IConnectionVars

    Sub New(ByVal typConnection As IConnectionVars)
        Try
            _typConnection = typConnection
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when a layout came back and the preview call completed. It returns False
    ''' on an empty layout or an exception.
    ''' </summary>
    Public Overridable Function PrintPriceList(ByVal lCustomerID As Long, ByVal dteEffectiveDate As Date, _
                        ByVal dteDateFrom_ForDisplay As Date, ByVal dteDateTo_ForDisplay As Date, ByVal bIncludesProductCode As Boolean, _
                        ByVal bIncludesUOM As Boolean, ByVal bIncludesPrice As Boolean, ByVal lReportGroupID As Long) As Boolean
        Dim bReturn As Boolean = False
        Try
            ' Casts ApplicationObject to a Form. The Finally block restores the cursor on every
            ' path, including the early Exit Try.
            CType(_typConnection.chlHandler.ApplicationObject, Form).Cursor = Cursors.WaitCursor

            Dim myHash As New Hashtable
            Dim myDataSet As New DataSet
            Dim sXML As String = ""
            Dim hshParameterFieldValuePE As New Hashtable
            Dim sRptFileName As String = ""

            ' The percent-delimited keys are placeholder names handed to GetPrintingData. Date
            ' values go through Date2SQL first.
            myHash("%customerid%") = lCustomerID
            myHash("%date_effective%") = _typConnection.dbcConnector.Date2SQL(dteEffectiveDate)
            myHash("%datefrom_fordisplay%") = _typConnection.dbcConnector.Date2SQL(dteDateFrom_ForDisplay)
            myHash("%dateto_fordisplay%") = _typConnection.dbcConnector.Date2SQL(dteDateTo_ForDisplay)
            ' A group ID of 0 means no group filter and leaves the placeholder empty. A group ID
            ' of 7 yields " WHERE PRG.GroupID = 7".
            If lReportGroupID = 0 Then
                myHash("%pricing_condition%") = ""
            Else
                myHash("%pricing_condition%") = " WHERE PRG.GroupID = " & lReportGroupID
            End If
            clsPrinting.GetPrintingData("PRICING_CUSTOMER_RATES", myDataSet, sXML, hshParameterFieldValuePE, _typConnection, myHash, 0)

            ' An empty layout means there is nothing to print. Exit Try jumps to Finally and the
            ' method returns False.
            If sXML = "" Then Exit Try
            ' sRptFileName is reused here to hold the formatted timestamp that fills %PrintedOn%.
            sRptFileName = _typConnection.mlpProcessor.FormatDate(Now(), "DATE_AndTime")
            ' CompareMethod.Text makes the placeholder match case-insensitive.
            sXML = Replace(sXML, "%UserName%", _typConnection.chlHandler.UserName, , , CompareMethod.Text)
            sXML = Replace(sXML, "%PrintedOn%", sRptFileName, , , CompareMethod.Text)

            sXML = GetXMLReport_RemoveFields(sXML, bIncludesProductCode, bIncludesUOM, bIncludesPrice)

            Dim clsPrint As New Print_Preview.PrintPreview(False)
            clsPrint.PrintPreview(sXML, myDataSet, _typConnection.chlHandler.ApplicationObject, hshParameterFieldValuePE, Nothing)
            hshParameterFieldValuePE.Clear()
            myDataSet.Dispose()
            bReturn = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            CType(_typConnection.chlHandler.ApplicationObject, Form).Cursor = Cursors.Default
        End Try
        Return bReturn

    End Function

    ''' <summary>
    ''' Removes only the first node matching the XPath. It returns True even when nothing matched,
    ''' and False only when an exception occurs.
    ''' </summary>
    Private Function XMLRemoveNode(ByRef xmlDoc As System.Xml.XmlDocument, ByVal sPath As String) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim myNode As System.Xml.XmlNode = xmlDoc.SelectSingleNode(sPath)
            If Not IsNothing(myNode) Then
                myNode.ParentNode.RemoveChild(myNode)
            End If
            bReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Removes both the header label and the body data carrying the same ID, so headings and values
    ''' stay aligned. If parsing fails, the original XML is returned unchanged.
    ''' </summary>
    Private Function GetXMLReport_RemoveFields(ByVal sXMLReport As String, ByVal bIncludesProductCode As Boolean, ByVal bIncludesUOM As Boolean, _
                                               ByVal bIncludesPrice As Boolean) As String
        'Will remove some of the report field (if specified not to) just before printing
        Dim sReturnXML As String = sXMLReport
        Try
            Dim xmlDocument As New System.Xml.XmlDocument()
            ' Setting InnerXml parses the string and throws on malformed XML, which lands in the
            ' Catch.
            xmlDocument.InnerXml = sXMLReport

            If bIncludesProductCode = False Then
                XMLRemoveNode(xmlDocument, "/REPORT/HEADER/LABEL[@ID='PRODUCT_CODE']")
                XMLRemoveNode(xmlDocument, "/REPORT/BODY/DATA[@ID='PRODUCT_CODE']")
            End If
            If bIncludesUOM = False Then
                XMLRemoveNode(xmlDocument, "/REPORT/HEADER/LABEL[@ID='UOM']")
                XMLRemoveNode(xmlDocument, "/REPORT/BODY/DATA[@ID='UOM']")
            End If
            If bIncludesPrice = False Then
                XMLRemoveNode(xmlDocument, "/REPORT/HEADER/LABEL[@ID='PRICE']")
                XMLRemoveNode(xmlDocument, "/REPORT/BODY/DATA[@ID='PRICE']")
            End If

            sReturnXML = xmlDocument.InnerXml

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturnXML
    End Function

    ''' <summary>
    ''' The dialog is shown modally, so its values are read only after the user closes it.
    ''' </summary>
    Public Overridable Sub PrintPriceList()
        Try
            Dim frm As New frmCustomerPriceListPrinting(_typConnection)
            frm.ShowDialog(CType(_typConnection.chlHandler.ApplicationObject, IWin32Window))

            ' A False Print flag means the user cancelled, so the form is disposed and nothing is
            ' printed.
            If Not frm.Print Then
                frm.Dispose()
                Exit Try
            End If

            ' A report group ID of 0 is passed straight through and means no group filter in the
            ' overload.
            PrintPriceList(frm.CustomerID, frm.EffectiveDate, frm.FromDate, frm.ToDate, frm.chkInclProductCodeColumn.Checked, _
                   frm.chkInclUOMColumn.Checked, frm.chkInclPriceColumn.Checked, frm.txtReportGroup.ID)
            frm.Dispose()
            frm = Nothing

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
