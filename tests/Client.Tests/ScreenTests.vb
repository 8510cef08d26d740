' Opens pricing and user screens through the client's menu, each test on its own new SQLite
' database. Rows are seeded with SQL, and the grids' DataGridViews are read and typed into as a
' user would. The constructor numbers the database, logs in and creates the menu. Dispose disposes
' the open forms and the menu, then closes the database. Open, Type, ClickBox and WithBoxClosed
' are the helpers the tests build on, and the handler's message history is read to check what the
' screens reported.
Imports Client
Imports LANTAVIA.Enums

''' <summary>
''' What the screens show and take, read from the grids on the screen (the DataGridView's cells)
''' and typed into them as a user does, each screen opened through the client's menu on a new
''' stand-in database (ScreenTestN) with the seed user logged in.
''' </summary>
Public Class ScreenTests
    Implements IDisposable

    Private ReadOnly _frmMain As frmMenu

    ''' <summary>
    ''' Shared, so it keeps counting across the instances xUnit creates per test. Each test
    ''' therefore gets ScreenTest1, ScreenTest2 and so on.
    ''' </summary>
    Private Shared _iTest As Integer

    Public Sub New()
        _iTest += 1
        ' The WAL and shared-memory files are passed with the main file.
        StartWithNewDatabase("ScreenTest" & _iTest, ".sqlite", ".sqlite-wal", ".sqlite-shm")
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        _frmMain = New frmMenu
        ' The menu becomes the handler's application object before any screen is opened from it.
        gchlHandler.ApplicationObject = _frmMain
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ToList copies the collection first, because disposing a form removes it from OpenForms
        ' during the loop.
        For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).ToList
            frmOpen.Dispose()
        Next
        _frmMain.Dispose()
        ' Closed last, after the forms that may still use the database.
        gchlHandler.DatabaseObject.CloseDatabase()
    End Sub

    ''' <summary>The menu's screen, set up by actSetup as its caller would, then shown.</summary>
    Private Function Open(Of T As Form)(ByVal sMenuName As String, Optional ByVal actSetup As Action(Of T) = Nothing) As T
        ' CType throws if the menu name opens a form of another type than T.
        Dim frmScreen As T = CType(_frmMain.GetMenuForm(sMenuName, False), T)
        ' The setup runs before Show, so the form's load sees what it set.
        If actSetup IsNot Nothing Then actSetup(frmScreen)
        frmScreen.Show()
        ' Lets the handlers queued by showing the form run before the test reads the screen.
        Application.DoEvents()
        ' Reads the history right after loading, so the tests' later reads, such as an expected
        ' empty history, concern only what follows.
        gchlHandler.GetMessageHistory()
        Return frmScreen
    End Function

    Private Shared Function Ctl(Of T As Control)(ByVal frmForm As Form, ByVal sName As String) As T
        ' The search is recursive through child controls, and the first match is taken. It throws
        ' IndexOutOfRangeException if the name is not found.
        Return CType(frmForm.Controls.Find(sName, True)(0), T)
    End Function

    ''' <summary>
    ''' Returns MAX(ID) of Param, which is the new row's ID only when sSQL inserted into Param.
    ''' Every caller here does.
    ''' </summary>
    Private Shared Function Exec(ByVal sSQL As String, Optional ByVal htbParams As Hashtable = Nothing) As Long
        With gtypConnection.dbcConnector
            If htbParams Is Nothing Then Assert.True(.ExecSQL(sSQL)) Else Assert.True(.ExecSQL(sSQL, htbParams))
            Return CLng(.GetDataSet("SELECT MAX([ID]) FROM [Param]").Tables(0).Rows(0)(0))
        End With
    End Function

    ''' <summary>The DataGridView that shows a grid control's rows.</summary>
    Private Shared Function Cells(ByVal frmForm As Form, ByVal sGrid As String) As DataGridView
        ' Single throws unless the grid control holds exactly one DataGridView.
        Return Ctl(Of Control)(frmForm, sGrid).Controls.OfType(Of DataGridView).Single
    End Function

    ''' <summary>Each row the grid shows, its cells' displayed texts joined by "|".</summary>
    Private Shared Function Shown(ByVal frmForm As Form, ByVal sGrid As String) As List(Of String)
        ' FormattedValue gives the text as displayed, so a stored 10 can show as "10.00". The
        ' new-row line of a five-column grid reads "||||".
        Return Cells(frmForm, sGrid).Rows.Cast(Of DataGridViewRow).Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) Convert.ToString(c.FormattedValue)))).ToList
    End Function

    Private Shared Function Headers(ByVal frmForm As Form, ByVal sGrid As String) As List(Of String)
        Return Cells(frmForm, sGrid).Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.HeaderText).ToList
    End Function

    ''' <summary>The user's click on a cell of the grid (at its centre, where a check box is); the grid's index of the column headed sColumn.</summary>
    Private Shared Function ClickCell(ByVal dgvGrid As DataGridView, ByVal iRow As Integer, ByVal sColumn As String) As Integer
        ' Single requires exactly one column with this header.
        Dim iColumn As Integer = dgvGrid.Columns.Cast(Of DataGridViewColumn).Single(Function(c) c.HeaderText = sColumn).Index
        ' With False the whole cell rectangle is returned. A cell scrolled out of view gives an
        ' empty rectangle, and the click then lands near 0,0.
        Dim rctCell As Drawing.Rectangle = dgvGrid.GetCellDisplayRectangle(iColumn, iRow, False)
        ' Integer division finds the centre: a cell at X 100 and width 75 is clicked at X 137.
        Dim mseClick As New MouseEventArgs(MouseButtons.Left, 1, rctCell.X + rctCell.Width \ 2, rctCell.Y + rctCell.Height \ 2, 0)
        For Each sEvent As String In {"OnMouseDown", "OnMouseClick", "OnMouseUp"}
            ' The grid's protected handlers are invoked by reflection in the order a real click
            ' raises them, so the grid selects the cell or toggles its box as it would for a user.
            GetType(DataGridView).GetMethod(sEvent, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dgvGrid, {mseClick})
        Next
        Return iColumn
    End Function

    ''' <summary>Types sText into a cell of the grid, as a user does; with bMoveOn the next cell of the row takes the focus (Enter).</summary>
    Private Shared Sub Type(ByVal frmForm As Form, ByVal sGrid As String, ByVal iRow As Integer, ByVal sColumn As String, ByVal sText As String, Optional ByVal bMoveOn As Boolean = False)
        Dim dgvGrid As DataGridView = Cells(frmForm, sGrid)
        Dim iColumn As Integer = ClickCell(dgvGrid, iRow, sColumn)
        ' True selects the cell's existing text, so the text set next replaces it.
        dgvGrid.BeginEdit(True)
        dgvGrid.EditingControl.Text = sText
        ' Marks the cell changed so that the commit which follows pushes the typed value.
        dgvGrid.NotifyCurrentCellDirty(True)
        ' Moving the current cell commits the edit as leaving the cell does. Column iColumn + 1
        ' must exist, or the indexer throws.
        If bMoveOn Then dgvGrid.CurrentCell = dgvGrid.Rows(iRow).Cells(iColumn + 1) Else dgvGrid.EndEdit()
        Application.DoEvents()
    End Sub

    ''' <summary>A user's click on the check box of a grid's cell, then on to another control (the grid ends the edit).</summary>
    Private Shared Sub ClickBox(ByVal frmForm As Form, ByVal sGrid As String, ByVal iRow As Integer, ByVal sColumn As String)
        ClickCell(Cells(frmForm, sGrid), iRow, sColumn)
        ' Commits the check value that the click toggled.
        Cells(frmForm, sGrid).EndEdit()
        Application.DoEvents()
    End Sub

    ''' <summary>Runs actOpen with the messages shown, closing each box (or dialog) that opens meanwhile.</summary>
    Private Shared Sub WithBoxClosed(ByVal actOpen As Action)
        ' Messages are shown only for the duration of the call, so the box appears and can be
        ' closed. Suppression is turned back on afterwards.
        gchlHandler.SuppressMessages = False
        ' A Windows Forms timer ticks on the UI thread, so its ticks still run while a modal box's
        ' message loop blocks actOpen.
        Using tmrPoll As New Timer With {.Interval = 100}
            AddHandler tmrPoll.Tick, Sub()
                                         ' The last visible modal form in OpenForms is the most
                                         ' recently opened box.
                                         Dim frmBox As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
                                         If frmBox IsNot Nothing Then frmBox.Close()
                                     End Sub
            tmrPoll.Start()
            actOpen()
            tmrPoll.Stop()
        End Using
        gchlHandler.SuppressMessages = True
    End Sub

    <Fact>
    Public Sub Grids_ShowTheRowsTheirScreensLoad_AndTakeANewLine()
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [PriceLevel] ([Code], [Description], [DiscountLevel], [DefaultDiscount], [MarkUpPercent]) VALUES ('RETAIL', 'Retail', 1, 0, 0), ('TRADE', 'Trade', 2, 10, 5)"))
        Dim frmLevels As DBStructure.frmPriceLevel = Open(Of DBStructure.frmPriceLevel)("mnupricelevel")
        ' The third entry is the grid's empty new row.
        Assert.Equal({"RETAIL|Retail|1|0.00|0.00", "TRADE|Trade|2|10.00|5.00", "||||"}, Shown(frmLevels, "grdPriceLevel"))
        Type(frmLevels, "grdPriceLevel", 2, "Description", "Wholesale")
        Type(frmLevels, "grdPriceLevel", 2, "Code", "WHOLE")
        Type(frmLevels, "grdPriceLevel", 2, "Level", "3")
        Type(frmLevels, "grdPriceLevel", 2, "Markup Percent", "5")
        Type(frmLevels, "grdPriceLevel", 2, "Default Discount", "4")
        ' Skip(2) drops the seeded rows. The typed line shows its values formatted, with a new
        ' empty row after it.
        Assert.Equal({"WHOLE|Wholesale|3|4.00|5.00", "||||"}, Shown(frmLevels, "grdPriceLevel").Skip(2))
        Assert.Equal({"LIST_PRICE|List price|1", "PRICE_LEVEL|Product price level|2"}, Shown(Open(Of DBStructure.frmPricingMethodPriority)("mnupricingmethodpriority_edit"), "grdPricingMethodPriority").Take(2))
        Assert.Equal({"0||0", "1||0", "2||0"}, Shown(Open(Of DBStructure.frmRounding)("mnurounding"), "grdRounding").Take(3))
    End Sub

    <Fact>
    Public Sub ProductPriceLevels_GridTakesItsColumnStyles_APriceTypedInAnotherRow_AndAFilledLevelStaysTicked()
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [PriceLevel] ([Code], [Description], [DiscountLevel]) VALUES ('RETAIL', 'Retail', 1)"))
        For iDigit As Integer = 0 To 9
            ' Each digit 0 to 9 rounds Up with a nearest value of 0.
            Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Rounding] ([Digit], [DirectionID], [NearestValue]) SELECT @Digit, [ID], 0 FROM [Param] WHERE [Param] = 'ROUNDING_DIRECTION' AND [Code] = 'Up'", New Hashtable From {{"@Digit", iDigit}}))
        Next
        Dim lUnitID As Long = Exec("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('UNIT_OF_MEASURE', 'EA', 'Each')")
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([PrincipalID], [Code], [LongDescription], [Sales_UOMID]) VALUES (@Principal, 'PROD1', 'First product', @Unit), (@Principal, 'PROD2', 'Second product', @Unit)",
                                                        New Hashtable From {{"@Unit", lUnitID}, {"@Principal", CLng(e_IMS_PrincipalID.IMS_PrincipalID)}}))
        ' Each product is saleable in EA with a conversion quantity of 1.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty], [Saleable]) SELECT [ID], @Unit, 1, 1 FROM [Product]", New Hashtable From {{"@Unit", lUnitID}}))
        Dim frmLevels As DBStructure.frmProductPriceLevels = Open(Of DBStructure.frmProductPriceLevels)("mnuproductpricelevels_entry")
        Ctl(Of Button)(frmLevels, "btnListProducts").PerformClick()
        Application.DoEvents()
        ' Each price level's code becomes a column after the fixed ones, here RETAIL.
        Assert.Equal({"Product Code", "Product Description", "Product Group", "Unit", "Effective Date", "Last Cost", "Std Cost", "RETAIL"}, Headers(frmLevels, "grdPriceLevel"))
        ' Row 1 is PROD2, so only its RETAIL price changes and PROD1's stays zero.
        Type(frmLevels, "grdPriceLevel", 1, "RETAIL", "9.95")
        Assert.Equal({"PROD1|First product||EA||0.000000|0.000000|0.000000", "PROD2|Second product||EA||0.000000|0.000000|9.950000"}, Shown(frmLevels, "grdPriceLevel"))
        ' Fill Price sets the ticked level's prices and leaves its box ticked; a click clears it, and the next Fill Price finds no level.
        ClickBox(frmLevels, "grdPriceLevelSelect", 0, "Select")
        ' The call is late-bound through Object, so the test need not name the control's type.
        CType(Ctl(Of Control)(frmLevels, "rdoSetAmountTo"), Object).Checked = True
        Ctl(Of Control)(frmLevels, "txtAmount").Text = "12.35"
        Ctl(Of Button)(frmLevels, "btnPreviewResult").PerformClick()
        Assert.Equal({"True|RETAIL|Retail|0.00|0.00"}, Shown(frmLevels, "grdPriceLevelSelect"))
        ' Both products take the same filled price, including PROD2 with its earlier 9.95.
        Assert.Equal({"PROD1|First product||EA||0.000000|0.000000|12.000000", "PROD2|Second product||EA||0.000000|0.000000|12.000000"}, Shown(frmLevels, "grdPriceLevel"))
        ' Rounding up to an ending of 0 at 2 decimals leaves a whole amount as it is.
        CType(Ctl(Of Control)(frmLevels, "chkRounding"), Object).Checked = True
        CType(Ctl(Of Control)(frmLevels, "cmbRoundToNoOfDecimal"), Object).SelectedIndex = 2
        Ctl(Of Control)(frmLevels, "txtAmount").Text = "13"
        Ctl(Of Button)(frmLevels, "btnPreviewResult").PerformClick()
        Assert.Equal({"PROD1|First product||EA||0.000000|0.000000|13.000000", "PROD2|Second product||EA||0.000000|0.000000|13.000000"}, Shown(frmLevels, "grdPriceLevel"))
        ClickBox(frmLevels, "grdPriceLevelSelect", 0, "Select")
        Assert.Equal({"False|RETAIL|Retail|0.00|0.00"}, Shown(frmLevels, "grdPriceLevelSelect"))
        ' Read here so that the Contains check below sees only what the next click reports.
        gchlHandler.GetMessageHistory()
        Ctl(Of Button)(frmLevels, "btnPreviewResult").PerformClick()
        Assert.Contains("Please select at least one price level.", gchlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PromotionPrice_CustomerGridTakesACode_AndTheDiscountTabHasItsHeading()
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('CUST1', 'First customer')"))
        Dim frmPromotion As DBStructure.frmPromotionPrice = Open(Of DBStructure.frmPromotionPrice)("mnupromotionprice")
        ' Multi-customer mode is chosen before a code is typed into the customer grid.
        CType(Ctl(Of Control)(frmPromotion, "rdoMultiCustomer"), Object).Checked = True
        Type(frmPromotion, "grdCustomers", 0, "CustomerCode", "CUST1")
        ' An empty history shows that the lookup of CUST1 raised no message.
        Assert.Equal("", gchlHandler.GetMessageHistory())
        Assert.Equal("CUST1|First customer|||", Shown(frmPromotion, "grdCustomers")(0))
        Dim tabDetails As TabControl = Ctl(Of TabControl)(frmPromotion, "tabDetails")
        ' A tab header with a positive height shows that the second tab is drawn.
        Assert.True(tabDetails.GetTabRect(1).Height > 0)
        ' A product style's line takes a unit typed in, one of its products' units.
        Dim lEachID As Long = Exec("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('UNIT_OF_MEASURE', 'EA', 'Each')")
        Dim lBoxID As Long = Exec("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('UNIT_OF_MEASURE', 'BOX', 'Box')")
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [ProductStyle] ([Code], [Description]) VALUES ('STY1', 'First style')"))
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [ProductStyleID], [Sales_UOMID]) SELECT 'PROD1', 'First product', [ID], @Each FROM [ProductStyle]", New Hashtable From {{"@Each", lEachID}}))
        ' The cross join gives each product every UNIT_OF_MEASURE row, EA and BOX among them.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID]) SELECT [Product].[ID], [Param].[ID] FROM [Product], [Param] WHERE [Param].[Param] = 'UNIT_OF_MEASURE'"))
        CType(Ctl(Of Control)(frmPromotion, "rdoMultiple"), Object).Checked = True
        Type(frmPromotion, "grdProducts", 0, "ProductStyleCode", "STY1")
        Type(frmPromotion, "grdProducts", 0, "UOMCode", "BOX")
        ' Checks the stored key rather than the text, so BOX must have resolved to its Param ID.
        Assert.Equal(lBoxID, CLng(CType(Ctl(Of Control)(frmPromotion, "grdProducts"), Object).DataSource(0)("UOMID")))
    End Sub

    <Fact>
    Public Sub User_TypedWarehouseIsLookedUp_AndANewLineOffered()
        Dim lGroupID As Long = Exec("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('CLIENT_PREFERENCES_GROUPNAME', 'USER', 'Users')")
        ' The Users group's SHOW_WAREHOUSE_RESTRICTION preference is set to the YESNO row coded
        ' Yes.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID]) SELECT @Group, 'SHOW_WAREHOUSE_RESTRICTION', [ID] FROM [Param] WHERE [Param] = 'YESNO' AND [Code] = 'Yes'", New Hashtable From {{"@Group", lGroupID}}))
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('MAIN', 'Main store')"))
        Dim frmUser As BrataTec.frmUser = Open(Of BrataTec.frmUser)("mnuadduser")
        Ctl(Of CheckBox)(frmUser, "chkRestrictWarehouses").Checked = True
        ' With bMoveOn the Warehouse cell is left for the next column of the same row, which
        ' commits the code as a user's Enter does.
        Type(frmUser, "grdWarehouses", 0, "Warehouse", "MAIN", True)
        Assert.Equal("", gchlHandler.GetMessageHistory())
        Assert.Equal({"MAIN|Main store", "|"}, Shown(frmUser, "grdWarehouses"))
        ' The current cell stays one of the grid's own (Mono's DataGridView repaints it when the grid loses the focus).
        Assert.Same(Cells(frmUser, "grdWarehouses"), Cells(frmUser, "grdWarehouses").CurrentCell.DataGridView)
    End Sub

    <Fact>
    Public Sub UserGroup_KeepsWhatWasTypedWhenAMessageBoxShows()
        Dim frmGroup As Form = Open(Of BrataTec.frmUserGroup)("mnuusergroup_entry")
        Ctl(Of Control)(frmGroup, "txtDescription").Text = "Clerks"
        ' The box that Save shows is closed by the timer, so the click returns.
        WithBoxClosed(Sub() Ctl(Of Button)(frmGroup, "btnSave").PerformClick())
        Assert.Equal("Clerks", Ctl(Of Control)(frmGroup, "txtDescription").Text)
    End Sub

    <Fact>
    Public Sub PricingMethodPriority_PrioritiesCorrectedAfterARefusedSave_MoveTheirRowsAlone_AndAreSaved()
        Dim frmPriority As DBStructure.frmPricingMethodPriority = Open(Of DBStructure.frmPricingMethodPriority)("mnupricingmethodpriority_edit")
        Dim lstSeeded As List(Of String) = Shown(frmPriority, "grdPricingMethodPriority")
        ' Priority 25 on row 2 makes the save below refuse.
        Type(frmPriority, "grdPricingMethodPriority", 2, "Priority", "25")
        WithBoxClosed(Sub() Ctl(Of Button)(frmPriority, "btnSave").PerformClick())
        ' The refusal left the rows sorted by priority: the customer price is last. The special price goes after it (Enter).
        Dim dgvPriority As DataGridView = Cells(frmPriority, "grdPricingMethodPriority")
        ' Column 2 is the Priority column. EditingControl is used next, so this grid enters
        ' editing as soon as a cell becomes current.
        dgvPriority.CurrentCell = dgvPriority.Rows(2).Cells(2)
        dgvPriority.EditingControl.Text = "30"
        dgvPriority.NotifyCurrentCellDirty(True)
        ' ProcessDialogKey with Enter commits the edit and moves on as the Enter key does.
        GetType(DataGridView).GetMethod("ProcessDialogKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dgvPriority, {Keys.Enter})
        Application.DoEvents()
        ' Skip(17) leaves exactly these two entries, so the grid shows 19 lines.
        Assert.Equal({"CUSTOMER_PRICE|Customer price|25", "SPECIAL_PRICE|Special price|30"}, Shown(frmPriority, "grdPricingMethodPriority").Skip(17))
        ' Both typed back, each row moves alone.
        Type(frmPriority, "grdPricingMethodPriority", 17, "Priority", "3")
        Type(frmPriority, "grdPricingMethodPriority", 18, "Priority", "4")
        ' Typing 3 and 4 back must restore the seeded order exactly.
        Assert.Equal(lstSeeded, Shown(frmPriority, "grdPricingMethodPriority"))
        Ctl(Of Button)(frmPriority, "btnSave").PerformClick()
        Assert.Contains("The record has been saved.", gchlHandler.GetMessageHistory())
        ' A newly opened screen reads from the database, so this checks the saved priorities.
        Assert.Equal(lstSeeded, Shown(Open(Of DBStructure.frmPricingMethodPriority)("mnupricingmethodpriority_edit"), "grdPricingMethodPriority"))
    End Sub

    <Fact>
    Public Sub Rounding_NearestValueTypedAfterEnter_IsKept_AndSaved()
        For iDigit As Integer = 0 To 9
            ' All ten digits start as Down with the nearest value left at its default.
            Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Rounding] ([Digit], [DirectionID]) SELECT @Digit, [ID] FROM [Param] WHERE [Param] = 'ROUNDING_DIRECTION' AND [Code] = 'Down'", New Hashtable From {{"@Digit", iDigit}}))
        Next
        Dim frmRounding As DBStructure.frmRounding = Open(Of DBStructure.frmRounding)("mnurounding")
        Dim dgvRounding As DataGridView = Cells(frmRounding, "grdRounding")
        ' Row 5 is digit 5, and column 1 its direction.
        dgvRounding.CurrentCell = dgvRounding.Rows(5).Cells(1)
        ' The direction, Enter, the nearest value in the cell Enter went to, Enter.
        For Each sText As String In {"Up", "10"}
            dgvRounding.EditingControl.Text = sText
            dgvRounding.NotifyCurrentCellDirty(True)
            GetType(DataGridView).GetMethod("ProcessDialogKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dgvRounding, {Keys.Enter})
            Application.DoEvents()
        Next
        Assert.Equal("5|Up|10", Shown(frmRounding, "grdRounding")(5))
        Ctl(Of Button)(frmRounding, "btnSave").PerformClick()
        Assert.Contains("The record has been saved.", gchlHandler.GetMessageHistory())
        ' Row 4 is shown unchanged, so the edit touched only row 5.
        Assert.Equal({"4|Down|0", "5|Up|10"}, Shown(Open(Of DBStructure.frmRounding)("mnurounding"), "grdRounding").Skip(4).Take(2))
    End Sub

    ''' <summary>A pricing code CUSTRATE keyed by a customer table, as a set-up puts them in; the IDs of the table and the code.</summary>
    Private Shared Function AddCustomerRateCode() As (TableID As Long, CodeID As Long)
        ' The enum's value is written both as the code text and as NumField1.
        Dim lEnumID As Long = Exec("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', @Enum, 'Customer', @Enum, 'Customer')",
                                   New Hashtable From {{"@Enum", CInt(enumPricingTableType.Debtor)}})
        ' The table row's NumField1 holds the enum row's ID.
        Dim lTableID As Long = Exec("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PRICING_TABLE', 'DEBTOR', 'Customer', @Enum)", New Hashtable From {{"@Enum", lEnumID}})
        ' The code row's NumField1 holds the table row's ID, and TextField3 holds the pricing
        ' type.
        Dim lCodeID As Long = Exec("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [FlagField1], [TextField3]) VALUES ('PRICING_CODE', 'CUSTRATE', 'Customer rate', @Table, 1, @Type)",
                                   New Hashtable From {{"@Table", lTableID}, {"@Type", CInt(enumPricingType.TMS_Pricing)}})
        Return (lTableID, lCodeID)
    End Function

    <Fact>
    Public Sub Pricing_QuantityBreaksKeepTheOrderTheyAreTypedIn()
        Dim lCodeID As Long = AddCustomerRateCode().CodeID
        Dim frmPricing As DBStructure.frmPricing = Open(Of DBStructure.frmPricing)("mnupricing_entry")
        ' Loads the code into the box as if it had been picked.
        Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)(frmPricing, "txtPricingCode").PopulateDetails(lCodeID)
        Type(frmPricing, "grdQtyBreak", 0, "QtyFrom", "1")
        Type(frmPricing, "grdQtyBreak", 1, "QtyFrom", "10")
        ' The first break shows 10 in its second column once the second break starts at 10.
        Assert.Equal({"1|10||", "10|||", "|||"}, Shown(frmPricing, "grdQtyBreak"))
    End Sub

    <Fact>
    Public Sub Pricing_ASupplierInitiatedPriceShowsItsSupplierAgain()
        Dim typCode = AddCustomerRateCode()
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('CUST1', 'First customer')"))
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Creditor] ([Code], [Name]) VALUES ('S400', 'Other supplier'), ('S500', 'Supplier')"))
        ' Both inserts below share this table. Each statement uses only the keys it names.
        Dim htbKeys As New Hashtable From {{"@Code", typCode.CodeID}, {"@Table", typCode.TableID}, {"@Type", CInt(enumPricingType.TMS_Pricing)}, {"@Date", Today}}
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [PricingHeader] ([PricingCodeID], [PricingTableTypeID_1], [PricingTableID_1], [PricingTypeID], [LastUpdated]) SELECT @Code, @Table, [ID], @Type, GETDATE() FROM [Debtor]", htbKeys))
        ' Only S500 is linked to the price, so S400 is there to show that the screen picks the
        ' linked supplier.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [PricingEffectiveDate] ([PricingHeaderID], [EffectiveDate], [FixedValue], [SupplierID], [ClaimAmount]) SELECT [PricingHeader].[ID], @Date, 12.5, [Creditor].[ID], 1.75 FROM [PricingHeader], [Creditor] WHERE [Creditor].[Code] = 'S500'", htbKeys))
        Dim frmPricing As DBStructure.frmPricing = Open(Of DBStructure.frmPricing)("mnupricing_entry")
        Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)(frmPricing, "txtPricingCode").PopulateDetails(typCode.CodeID)
        ' Loads the one debtor as the first pricing table's key, which brings up the price seeded
        ' above.
        Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)(frmPricing, "txtPricingTable_1").PopulateDetails(CLng(gtypConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [Debtor]").Tables(0).Rows(0)(0)))
        Assert.Equal("", gchlHandler.GetMessageHistory())
        Assert.Equal("S500", Ctl(Of Control)(frmPricing, "txtSupplier").Text)
    End Sub

    <Fact>
    Public Sub PricingListing_ShowsItsAmountsInTheLanguagesFormat()
        Dim typCode = AddCustomerRateCode()
        Dim lTableID As Long = typCode.TableID, lCodeID As Long = typCode.CodeID
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('CUST1', 'First customer')"))
        ' Dated yesterday, so the price is already in effect today.
        Dim htbKeys As New Hashtable From {{"@Code", lCodeID}, {"@Table", lTableID}, {"@Type", CInt(enumPricingType.TMS_Pricing)}, {"@Date", Today.AddDays(-1)}}
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [PricingHeader] ([PricingCodeID], [PricingTableTypeID_1], [PricingTableID_1], [PricingTypeID]) SELECT @Code, @Table, [ID], @Type FROM [Debtor]", htbKeys))
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [PricingEffectiveDate] ([PricingHeaderID], [EffectiveDate], [FixedValue]) SELECT [ID], @Date, 12.5 FROM [PricingHeader]", htbKeys))
        Dim frmListing As DBStructure.frmPricing_Listing = Open(Of DBStructure.frmPricing_Listing)("mnupricing_listing")
        ' The row is the one debtor's price under CUSTRATE, with its amount column formatted to
        ' two decimals.
        Assert.Equal({"CUST1|First customer|0.00|||"}, Shown(frmListing, "grdTables"))
    End Sub

End Class
