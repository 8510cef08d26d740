' Builds a small customer pricing set-up in a fresh SQLite database, opens the customer price list
' screen through the client's menu, and checks the PDF that its print preview exports. The inserts
' and the login come first. The two WhenShown handlers are registered before OpenScreen so each is
' waiting when its form appears: the first fills in the customer and prints, and the second
' exports and keeps the status text. The file path is cut from that text, and each page's content
' is walked for its strings. The file is deleted before the assertions check the page count, the
' customer name, the product codes and the prices.
Imports Client

''' <summary>
''' The customer price list from the client's menu to a PDF file: the line asks for the customer,
''' the preview shows the list, and its export writes the file. Starts as ClientTests does.
''' </summary>
Public Class PriceListPrintTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from the database that
    ''' StartWithNewDatabase prepares under this name.
    ''' </summary>
    Public Sub New()
        StartWithNewDatabase("ClientTest", ".sqlite")
    End Sub

    <Fact>
    Public Sub CustomerRatePrinting_PreviewExportsTheCustomersPriceListToAPdf()
        ' A customer-and-product pricing header (its tables' type enums: debtor 1, product 11) pricing both products for CUST02.
        Dim sTable As String = "(SELECT MIN(T.[ID]) FROM [Param] AS T INNER JOIN [Param] AS E ON E.[ID] = T.[NumField1] WHERE T.[Param] = 'PRICING_TABLE' AND E.[NumField1] = {0})"
        ' The order matters. The enum rows and their PRICING_TABLE rows are inserted only where
        ' missing (NOT EXISTS), so seed rows are not duplicated. Each header is then made from one
        ' product row, with the literal 2 as its debtor key. sTable's {0} becomes 1 or 11, and the
        ' lowest matching table ID is taken. Fixed values are 10.5 plus the header ID, so headers
        ' 1 and 2 give the 11.5 and 12.5 asserted at the end.
        For Each sSQL As String In {"INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('CUST01', 'Harbour Foods'), ('CUST02', 'Northside Traders')",
                                    "INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('PRD01', 'Olive oil 1L'), ('PRD02', 'Rice 5kg')",
                                    "INSERT INTO [Param] ([Param], [Code], [NumField1]) SELECT 'PRICING_TABLE_TYPE_ENUM', '1', 1 WHERE NOT EXISTS (SELECT 1 FROM [Param] WHERE [Param] = 'PRICING_TABLE_TYPE_ENUM' AND [NumField1] = 1)",
                                    "INSERT INTO [Param] ([Param], [Code], [NumField1]) SELECT 'PRICING_TABLE_TYPE_ENUM', '11', 11 WHERE NOT EXISTS (SELECT 1 FROM [Param] WHERE [Param] = 'PRICING_TABLE_TYPE_ENUM' AND [NumField1] = 11)",
                                    "INSERT INTO [Param] ([Param], [Code], [NumField1]) SELECT 'PRICING_TABLE', E.[Code], E.[ID] FROM [Param] AS E WHERE E.[Param] = 'PRICING_TABLE_TYPE_ENUM' AND E.[NumField1] IN (1, 11) AND NOT EXISTS (SELECT 1 FROM [Param] AS T WHERE T.[Param] = 'PRICING_TABLE' AND T.[NumField1] = E.[ID])",
                                    "INSERT INTO [PricingHeader] ([PricingTableTypeID_1], [PricingTableID_1], [PricingTableTypeID_2], [PricingTableID_2]) SELECT " & String.Format(sTable, 1) & ", 2, " & String.Format(sTable, 11) & ", [ID] FROM [Product]",
                                    "INSERT INTO [PricingEffectiveDate] ([PricingHeaderID], [EffectiveDate], [FixedValue]) SELECT [ID], '20260101', 10.5 + [ID] FROM [PricingHeader]"}
            ' The statement text is the failure message, so a failed insert names itself.
            Assert.True(gtypConnection.dbcConnector.ExecSQL(sSQL), sSQL)
        Next
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        ' Set inside the preview handler and read only after the menu's Using block has ended.
        Dim sStatus As String = ""
        Using frmMain As New frmMenu
            gchlHandler.ApplicationObject = frmMain
            frmMain.Show()
            ' The customer is typed and looked up as leaving the box does, then Print; the preview exports and is closed.
            WhenShown(Of Form)(Sub(frmShown)
                                                          Dim txtCustomer As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced = frmShown.Controls.Find("txtCustomer", True).Single
                                                          txtCustomer.Text = "CUST02"
                                                          txtCustomer.LookupCode(False)
                                                          ' Printing opens the preview that the second handler
                                                          ' takes.
                                                          CType(frmShown.Controls.Find("btnPrint", True).Single, Button).PerformClick()
                                                      End Sub, "frmCustomerPriceListPrinting")
            WhenShown(Of Form)(Sub(frmShown)
                                             ' The export writes the PDF and reports "Exported to
                                             ' " followed by the path in the status label. The
                                             ' parsing after the Using block relies on that
                                             ' prefix.
                                             frmShown.Controls.OfType(Of ToolStrip).Single(Function(tls) tls.Name = "tlsPreview").Items("btnExport").PerformClick()
                                             sStatus = frmShown.Controls.OfType(Of StatusStrip).Single.Items("lblStatus").Text
                                             frmShown.Close()
                                         End Sub, "frmPrintPreview")
            Dim lstScreens As ListBox = frmMain.Controls.OfType(Of ListBox).Single
            ' The entry is found by its displayed text. If it is missing, IndexOf gives -1 and
            ' nothing is selected.
            lstScreens.SelectedIndex = lstScreens.Items.Cast(Of Object).Select(Function(oItem) lstScreens.GetItemText(oItem)).ToList.IndexOf("Customer Rate Printing")
            frmMain.OpenScreen()
        End Using
        Assert.StartsWith("Exported to ", sStatus)
        ' Everything after the prefix is the file path, for example "Exported to C:\x.pdf" gives
        ' "C:\x.pdf".
        Dim sPDF As String = sStatus.Substring("Exported to ".Length)
        ' The texts the PDF's pages write: the list's one page
        Dim lstTexts As New List(Of String)
        Dim iPages As Integer = 0
        Try
            ' Import mode opens the file read-only, which is enough to read page content.
            Using pdfDocument As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(sPDF, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
                iPages = pdfDocument.PageCount
                For Each pdfPage As PdfSharp.Pdf.PdfPage In pdfDocument.Pages
                    ' Declared as Nothing first so that the lambda below can call itself.
                    Dim acnRead As Action(Of PdfSharp.Pdf.Content.Objects.CObject) = Nothing
                    ' Walks the content tree. A string is collected, and operators' operands and
                    ' sequences (arrays among them) are descended, so text given to a text
                    ' operator singly or in an array is found.
                    acnRead = Sub(cobItem)
                                  If TypeOf cobItem Is PdfSharp.Pdf.Content.Objects.CString Then lstTexts.Add(CType(cobItem, PdfSharp.Pdf.Content.Objects.CString).Value)
                                  If TypeOf cobItem Is PdfSharp.Pdf.Content.Objects.COperator Then CType(cobItem, PdfSharp.Pdf.Content.Objects.COperator).Operands.ToList.ForEach(acnRead)
                                  If TypeOf cobItem Is PdfSharp.Pdf.Content.Objects.CSequence Then CType(cobItem, PdfSharp.Pdf.Content.Objects.CSequence).ToList.ForEach(acnRead)
                              End Sub
                    acnRead(PdfSharp.Pdf.Content.ContentReader.ReadContent(pdfPage))
                Next
            End Using
        Finally
            ' The delete sits in Finally so a failed read still removes the file. The assertions
            ' follow it for the same reason.
            File.Delete(sPDF)
        End Try
        Assert.Equal(1, iPages)
        ' The strings are joined so that the name is found even if it spans several strings.
        Assert.Contains("Northside Traders", String.Join(" ", lstTexts))
        ' Assert.Equal compares the filtered sequence element by element, so PRD01 must come
        ' before PRD02.
        Assert.Equal({"PRD01", "PRD02"}, lstTexts.Where(Function(sText) sText.StartsWith("PRD")))
        ' Val reads the leading number of a string, so "11.50" matches 11.5 while text such as
        ' "PRD01" gives 0.
        Assert.Contains(lstTexts, Function(sText) Val(sText) = 11.5)
        Assert.Contains(lstTexts, Function(sText) Val(sText) = 12.5)
    End Sub

End Class
