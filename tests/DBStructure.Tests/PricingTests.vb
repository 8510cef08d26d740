' Drives DBStructure's pricing, price-level, promotion, rounding, preference and small dialog
' screens as xUnit tests. Each test gets a fresh class instance, whose constructor builds a new
' database, logs in and creates the menu form that every screen is opened through. A test seeds
' rows with SQL through Exec, Rows and IDOf, and opens screens with Open. It fills controls
' directly, with PopulateDetails or with TypeInto, then presses buttons with Click. Click returns
' the handler's message history, which the assertions search. Grids are read back as text with
' Shown or edited through the DataView that Grid returns, and Dispose closes every form a test
' left open.
Imports Client
Imports LANTAVIA.Enums

''' <summary>
''' The pricing and preference screens of DBStructure as the client's menu opens them, each
''' test on a new stand-in database (PricingTestN) with the seed user logged in.
''' </summary>
Public Class PricingTests
    Implements IDisposable

    ''' <summary>
    ''' The menu form every screen comes from: Open calls its GetMenuForm, the constructor makes it
    ''' the handler's application object, and Dispose disposes it after the open forms are closed.
    ''' </summary>
    Private ReadOnly _frmMain As frmMenu

    ''' <summary>
    ''' Shared so the count outlives the new instance created for each test, giving each test its
    ''' own database name.
    ''' </summary>
    Private Shared _iTest As Integer

    Public Sub New()
        ' A database of its own per test: DBStructure keeps client preferences cached by database name, and the
        ' stand-in's write-ahead log of a deleted database would be replayed into a new one of that name.
        _iTest += 1
        Dim sDatabase As String = "PricingTest" & _iTest
        StartWithNewDatabase(sDatabase)
        ' The seed login must succeed before the menu is built; if it fails, the assertion stops
        ' the test here rather than leaving screens to fail later with no user.
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        _frmMain = New frmMenu
        gchlHandler.ApplicationObject = _frmMain
        ' Reading the history here takes out whatever start-up and login recorded, so a test's
        ' first Click returns only the messages its own click produced.
        gchlHandler.GetMessageHistory()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The list is a snapshot because closing a form removes it from Application.OpenForms;
        ' looping over the live collection would change it under the loop.
        For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).ToList
            frmOpen.Close()
        Next
        ' The menu is disposed after the loop, which may already have closed it along with the
        ' screens.
        _frmMain.Dispose()
    End Sub

    ''' <summary>The menu's screen, set up by actSetup (as its caller would) and shown (its Load run).</summary>
    Private Function Open(Of T As Form)(ByVal sMenuName As String, Optional ByVal actSetup As Action(Of T) = Nothing) As T
        ' The screen comes from the menu by its menu item name, as a menu click would create it; a
        ' T that does not match the returned form makes CType throw.
        Dim frmScreen As T = CType(_frmMain.GetMenuForm(sMenuName, False), T)
        ' Setup runs before Show, so properties that the screen's Load reads (a mode, a group, a
        ' label) are already in place when Load runs.
        If actSetup IsNot Nothing Then actSetup(frmScreen)
        frmScreen.Show()
        ' Pumps the queued window messages so Load and layout have finished before the test reads
        ' any control.
        Application.DoEvents()
        Return frmScreen
    End Function

    Private Shared Function Ctl(Of T As Control)(ByVal frmForm As Form, ByVal sName As String) As T
        ' The search covers nested containers; the first match is used, and a name that matches
        ' nothing makes the (0) index throw.
        Return CType(frmForm.Controls.Find(sName, True)(0), T)
    End Function

    Private Shared Function Click(ByVal frmForm As Form, ByVal sButton As String) As String
        ' PerformClick is found by reflection, so any control type with a public PerformClick can
        ' be clicked, not only Button; the control is looked up twice by the same name and both
        ' lookups return the same first match.
        Ctl(Of Control)(frmForm, sButton).GetType.GetMethod("PerformClick").Invoke(Ctl(Of Control)(frmForm, sButton), Nothing)
        Application.DoEvents()
        ' Returns the history of messages since the last read, so each call sees only what this
        ' click and its handlers reported.
        Return gchlHandler.GetMessageHistory()
    End Function

    ''' <summary>Clicks sButton with the messages shown, answering each box that opens with its button sAnswer.</summary>
    Private Shared Function ClickAnswering(ByVal frmForm As Form, ByVal sButton As String, ByVal sAnswer As String) As Boolean
        ' Set by the timer handler below, which runs on this thread while the click is still in
        ' progress.
        Dim bAnswered As Boolean = False
        ' Messages are let through as real boxes here, so the click's handler stops in each box's
        ' modal loop until the timer answers it.
        gchlHandler.SuppressMessages = False
        ' A modal box's message loop keeps dispatching timer ticks, so the poll runs every 100 ms
        ' even while PerformClick is blocked inside the box.
        Using tmrPoll As New Timer With {.Interval = 100}
            AddHandler tmrPoll.Tick, Sub()
                                         ' The newest visible modal form is taken as the box,
                                         ' because forms are added to OpenForms in the order they
                                         ' open.
                                         Dim frmBox As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
                                         If frmBox Is Nothing Then Exit Sub
                                         ' The "&" mnemonic markers are removed, so a button
                                         ' captioned "&Yes" matches the answer "Yes".
                                         Dim btnAnswer As Button = frmBox.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = sAnswer)
                                         bAnswered = bAnswered Or btnAnswer IsNot Nothing
                                         ' A box without the wanted button is closed instead, so
                                         ' the click can never hang; bAnswered stays True once any
                                         ' box has been answered.
                                         If btnAnswer IsNot Nothing Then btnAnswer.PerformClick() Else frmBox.Close()
                                     End Sub
            tmrPoll.Start()
            ' PerformClick returns only after the button's handler, and every box it opened, has
            ' finished.
            Ctl(Of Button)(frmForm, sButton).PerformClick()
            tmrPoll.Stop()
        End Using
        ' Suppression is restored so later Clicks record their messages without opening boxes that
        ' nothing would answer.
        gchlHandler.SuppressMessages = True
        Return bAnswered
    End Function

    Private Shared Function Exec(ByVal sSQL As String, Optional ByVal htbParams As Hashtable = Nothing) As Long
        With gtypConnection.dbcConnector
            ' ExecSQL reports success as a Boolean; the assertion fails the test at the statement
            ' that did not run.
            If htbParams Is Nothing Then Assert.True(.ExecSQL(sSQL)) Else Assert.True(.ExecSQL(sSQL, htbParams))
            ' Returns the highest Param ID whichever table the statement wrote to, so callers use
            ' it as a new row's ID only right after an insert into Param. For example, the second
            ' Exec in AddPriceCard returns the ID of the PRICING_CODE row it has just added.
            Return CLng(.GetDataSet("SELECT MAX([ID]) FROM [Param]").Tables(0).Rows(0)(0))
        End With
    End Function

    Private Shared Function Rows(ByVal sSQL As String) As DataRowCollection
        ' Only the first table of the result set is read; callers that index (0)(0) need at least
        ' one row.
        Return gtypConnection.dbcConnector.GetDataSet(sSQL).Tables(0).Rows
    End Function

    Private Shared Function Box(ByVal frmForm As Form, ByVal sName As String) As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
        Return Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)(frmForm, sName)
    End Function

    ''' <summary>The rows grid sGrid shows (blank rows left out): the texts of each row's visible cells, joined by "|".</summary>
    Private Shared Function Shown(ByVal frmForm As Form, ByVal sGrid As String) As List(Of String)
        ' The grid control is expected to hold exactly one DataGridView among its direct children;
        ' Single throws if there is none or more than one.
        Dim dgvRows As DataGridView = Ctl(Of Control)(frmForm, sGrid).Controls.OfType(Of DataGridView).Single
        ' Each row's visible cells are joined by their displayed text, so a value saved as 3 reads
        ' "3.00" when the grid formats it that way. A row whose visible cells are all blank, such
        ' as "||", is dropped.
        Return dgvRows.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).
            Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell).Where(Function(c) c.Visible).Select(Function(c) c.FormattedValue.ToString))).
            Where(Function(sRow) sRow.Replace("|", "").Trim <> "").ToList
    End Function

    Private Shared Function Grid(ByVal frmForm As Form, ByVal sGrid As String) As DataView
        ' The grid's data source is cast to a DataView; rows edited through it or its Table are
        ' the screen's own bound data, which the screen's save then reads.
        Return CType(Ctl(Of LANTAVIAGrid.XtraDBGrid)(frmForm, sGrid).DataSource, DataView)
    End Function

    ''' <summary>Types sText into the box and leaves it, as a user does: its Validated looks the text up.</summary>
    Private Shared Sub TypeInto(ByVal txtBox As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced, ByVal sText As String)
        txtBox.Text = sText
        ' The protected OnValidated is invoked by reflection to raise Validated directly, without
        ' moving focus to another control.
        txtBox.GetType.GetMethod("OnValidated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(txtBox, {EventArgs.Empty})
    End Sub

    Private Shared Function IDOf(ByVal sTable As String, ByVal sCodeColumn As String, ByVal sCode As String) As Long
        ' The code is passed as a parameter; the table and column names are joined into the text.
        ' A code with no row makes Rows(0) throw, and a duplicate code gives the first ID
        ' returned.
        Return CLng(gtypConnection.dbcConnector.GetDataSet("SELECT [ID] FROM [" & sTable & "] WHERE [" & sCodeColumn & "] = @Code", "Table", New Hashtable From {{"@Code", sCode}}).Tables(0).Rows(0)(0))
    End Function

    ''' <summary>
    ''' The README's price card: PRODUCT_PRICE prices a product (a PRICING_TABLE of the seeded product
    ''' type) for a customer (the seeded CUSTOMER table, left blank for the standard price) by quantity
    ''' breaks; customers CUST1 and CUST2 and product PROD1 as a set-up puts them in.
    ''' </summary>
    Private Shared Function AddPriceCard() As Long
        ' Adds the PRODUCT pricing table, linked through NumField1 to the seeded
        ' PRICING_TABLE_TYPE_ENUM row with Code '11'. If no such row exists, the SELECT inserts
        ' nothing.
        Exec("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) SELECT 'PRICING_TABLE', 'PRODUCT', 'Product', [ID] FROM [Param] WHERE [Param] = 'PRICING_TABLE_TYPE_ENUM' AND [Code] = '11'")
        ' The two aliases each match one row, so their cross join inserts a single PRICING_CODE
        ' row with the customer table in NumField1 and the product table in NumField2. Its ID is
        ' what Exec returns and what the card is known by.
        Dim lCodeID As Long = Exec("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [FlagField1], [TextField3]) SELECT 'PRICING_CODE', 'PRODUCT_PRICE', 'Product prices', C.[ID], P.[ID], 1, '0' FROM [Param] AS C, [Param] AS P " &
                                   "WHERE C.[Param] = 'PRICING_TABLE' AND C.[Code] = 'CUSTOMER' AND P.[Param] = 'PRICING_TABLE' AND P.[Code] = 'PRODUCT'")
        ' The features row ties the new code (@Code) to the customer table.
        Exec("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [NumField3]) SELECT 'PRICING_CODE_TABLE_FEATURES', 'PRODUCT_PRICE_CUSTOMER', 'Standard prices', @Code, [ID], 1 FROM [Param] WHERE [Param] = 'PRICING_TABLE' AND [Code] = 'CUSTOMER'",
             New Hashtable From {{"@Code", lCodeID}})
        ' Both customers are added in one multi-row VALUES statement; ExecSQL is called directly
        ' because no Param ID is wanted.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [Active]) VALUES ('CUST1', 'First customer', 1), ('CUST2', 'Second customer', 1)"))
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [Active], [PrincipalID]) VALUES ('PROD1', 'First product', 1, -1)"))
        Return lCodeID
    End Function

    ''' <summary>Enters and saves a price of the card on the pricing screen: its customer ("": none), the product and its quantity breaks (pairs of from and per unit).</summary>
    Private Sub EnterPrice(ByVal lCodeID As Long, ByVal sCustomer As String, ByVal ParamArray aBreaks() As Decimal)
        ' Each call opens its own pricing screen and closes it after the save, so one test can
        ' enter several prices in turn.
        Dim frmPricing As DBStructure.frmPricing = Open(Of DBStructure.frmPricing)("mnupricing_entry")
        ' The code is chosen first; the customer and product slots are labelled and checked only
        ' once a code is set.
        Box(frmPricing, "txtPricingCode").PopulateDetails(lCodeID)
        If sCustomer <> "" Then Box(frmPricing, "txtPricingTable_1").PopulateDetails(IDOf("Debtor", "DebtorNo", sCustomer))
        Box(frmPricing, "txtPricingTable_2").PopulateDetails(IDOf("Product", "Code", "PROD1"))
        Dim dtvBreaks As DataView = Grid(frmPricing, "grdQtyBreak")
        ' Rows already in the grid are removed so that only the given breaks are saved.
        dtvBreaks.Table.Rows.Clear()
        ' Each break runs to the next one's "from", as the grid fills it in.
        For iBreak As Integer = 0 To aBreaks.Length - 1 Step 2
            ' Columns are filled as from, to (text), 0 and per-unit price; the last break's "to"
            ' is blank. For example, breaks 1, 3, 10, 2.5 give rows (1, "10", 0, 3) and (10, "",
            ' 0, 2.5).
            dtvBreaks.Table.Rows.Add(aBreaks(iBreak), If(iBreak + 2 < aBreaks.Length, aBreaks(iBreak + 2).ToString, ""), 0D, aBreaks(iBreak + 1))
        Next
        ' The save must report success; a validation message instead fails the test here.
        Assert.Contains("The record has been saved.", Click(frmPricing, "btnSave"))
        frmPricing.Close()
    End Sub

    <Fact>
    Public Sub Pricing_SavesAStandardPriceWithTwoQuantityBreaks_AndShowsItAgainToBeSavedAsNew()
        Dim lCodeID As Long = AddPriceCard()
        Dim frmPricing As DBStructure.frmPricing = Open(Of DBStructure.frmPricing)("mnupricing_entry")
        ' The expected message is built from the label's own text, so the check follows whatever
        ' caption the screen gives the code field.
        Assert.Contains(Ctl(Of Control)(frmPricing, "lblPricingCode").Text & " must not be empty", Click(frmPricing, "btnSave"))
        Box(frmPricing, "txtPricingCode").PopulateDetails(lCodeID)
        ' The customer may be left blank (the standard price); the product may not.
        Assert.Equal({"Customer", "Product"}, {Ctl(Of Control)(frmPricing, "lblPricingTable_1").Text, Ctl(Of Control)(frmPricing, "lblPricingTable_2").Text})
        ' With the code chosen, a blank customer passes, but a blank product stops the save; Save
        ' As New stays hidden while no saved price is loaded.
        Assert.Contains("Product must not be empty", Click(frmPricing, "btnSave"))
        Assert.False(Ctl(Of Control)(frmPricing, "btnSaveAsNew").Visible)
        frmPricing.Close()

        ' A standard price with two breaks: from 1 at 3.00 and from 10 at 2.50.
        EnterPrice(lCodeID, "", 1D, 3D, 10D, 2.5D)
        frmPricing = Open(Of DBStructure.frmPricing)("mnupricing_entry")
        Box(frmPricing, "txtPricingCode").PopulateDetails(lCodeID)
        ' Choosing the same code and product again loads the saved price back into the screen.
        Box(frmPricing, "txtPricingTable_2").PopulateDetails(IDOf("Product", "Code", "PROD1"))
        Assert.Equal("PROD1", Box(frmPricing, "txtPricingTable_2").Text)
        ' The first break's "to" reads 10, filled from the next break's "from", while the last
        ' break's "to" stays blank.
        Assert.Equal({"1|10|0|3", "10||0|2.5"}, Shown(frmPricing, "grdQtyBreak"))
        ' With a saved price loaded, the screen offers Save As New and the effective date browse.
        Assert.True(Ctl(Of Control)(frmPricing, "btnSaveAsNew").Visible)
        Assert.True(Ctl(Of Control)(frmPricing, "btnBrowseEffectiveDate").Visible)
    End Sub

    <Fact>
    Public Sub Pricing_ALimitedMaximumTakesAQuantity()
        Dim lCodeID As Long = AddPriceCard()
        Dim frmPricing As DBStructure.frmPricing = Open(Of DBStructure.frmPricing)("mnupricing_entry")
        Box(frmPricing, "txtPricingCode").PopulateDetails(lCodeID)
        Dim txtMaximumQty As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced = Box(frmPricing, "txtMaximumQty")
        ' The maximum quantity stays hidden until a maximum type is chosen.
        Assert.False(txtMaximumQty.Visible)
        ' The seeded LIMITED maximum type is picked by its ID, looked up with Rows.
        Box(frmPricing, "txtMaximumQtyType").PopulateDetails(CLng(Rows("SELECT [ID] FROM [Param] WHERE [Param] = 'PRICING_MAX_VALUE_TYPE' AND [Code] = 'LIMITED'")(0)(0)))
        Assert.True(txtMaximumQty.Visible)
        Assert.False(txtMaximumQty.Properties.ReadOnly)
    End Sub

    <Fact>
    Public Sub PricingListing_ListsEveryRateAsStandard_AndACustomersRateForThatCustomer()
        Dim lCodeID As Long = AddPriceCard()
        EnterPrice(lCodeID, "", 1D, 3D, 10D, 2.5D)
        ' CUST1 gets a single break, from 1 at 2.75, alongside the standard price.
        EnterPrice(lCodeID, "CUST1", 1D, 2.75D)

        Dim frmListing As DBStructure.frmPricing_Listing = Open(Of DBStructure.frmPricing_Listing)("mnupricing_listing")
        Assert.Equal({"PRODUCT_PRICE|Product prices"}, Shown(frmListing, "grdPricingCode"))
        ' Each break of each price is its own line, and the blank customer is shown as "(non
        ' specific)". The standard price gives two lines and CUST1 one.
        Assert.Equal({"(non specific)|(non specific)|PROD1|First product|0.00|1.00|0.00|3.00", "(non specific)|(non specific)|PROD1|First product|0.00|10.00|0.00|2.50",
                      "CUST1|First customer|PROD1|First product|0.00|1.00|0.00|2.75"}, Shown(frmListing, "grdTables"))
        ' The break grid shows the first line's price; the last break's blank "to" is displayed as
        ' 0.00.
        Assert.Equal({"1.00|10.00|0.00|3.00", "10.00|0.00|0.00|2.50"}, Shown(frmListing, "grdQtyBreak"))

        ' In customer mode the customer columns leave the table grid, since the customer is fixed
        ' by txtPricingRef.
        Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton)(frmListing, "rdoCustomer").Checked = True
        Box(frmListing, "txtPricingRef").PopulateDetails(IDOf("Debtor", "DebtorNo", "CUST1"))
        Assert.Equal({"PRODUCT_PRICE|Product prices"}, Shown(frmListing, "grdPricingCode"))
        ' What applies to the customer: the standard prices (a blank customer) and its own rate.
        Assert.Equal({"PROD1|First product|0.00|1.00|0.00|3.00", "PROD1|First product|0.00|10.00|0.00|2.50", "PROD1|First product|0.00|1.00|0.00|2.75"}, Shown(frmListing, "grdTables"))
        Box(frmListing, "txtPricingRef").PopulateDetails(IDOf("Debtor", "DebtorNo", "CUST2"))
        ' For CUST2, which has no price of its own, the code list comes up empty even though
        ' standard prices exist.
        Assert.Empty(Shown(frmListing, "grdPricingCode"))
    End Sub

    <Fact>
    Public Sub PricingListing_ListsACardWithAProductGroupSlot_AsStandardAndForACustomer()
        Dim lCodeID As Long = AddPriceCard()
        ' The product group is added through Exec, so its Param ID comes back for the pricing slot
        ' set below.
        Dim lGroupID As Long = Exec("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('PRODUCT_GROUP', 'OIL', 'Oils')")
        ' A second pricing table, linked to the type row with Code '21'; its TextField2 names
        ' PRODUCT_GROUP, the Param group that lGroupID, used for slot 2 below, belongs to.
        Exec("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField2]) SELECT 'PRICING_TABLE', 'GROUP', 'Product group', [ID], 'PRODUCT_GROUP' FROM [Param] WHERE [Param] = 'PRICING_TABLE_TYPE_ENUM' AND [Code] = '21'")
        ' Built like PRODUCT_PRICE but with FlagField3 set instead of FlagField1; its prices are
        ' entered as a fixed value rather than as quantity breaks.
        Dim lDealID As Long = Exec("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [FlagField3], [TextField3]) SELECT 'PRICING_CODE', 'GROUP_DEAL', 'Group deals', C.[ID], G.[ID], 1, '0' FROM [Param] AS C, [Param] AS G " &
                                   "WHERE C.[Param] = 'PRICING_TABLE' AND C.[Code] = 'CUSTOMER' AND G.[Param] = 'PRICING_TABLE' AND G.[Code] = 'GROUP'")
        Exec("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [NumField3]) SELECT 'PRICING_CODE_TABLE_FEATURES', 'GROUP_DEAL_CUSTOMER', 'Standard deals', @Code, [ID], 1 FROM [Param] WHERE [Param] = 'PRICING_TABLE' AND [Code] = 'CUSTOMER'",
             New Hashtable From {{"@Code", lDealID}})
        ' One product price is saved, so the listing has a second code to show after the deal.
        EnterPrice(lCodeID, "", 1D, 3D)
        ' The first pass saves the standard deal at 5 and the second saves CUST1's deal at 4.5.
        For Each sCustomer As String In {"", "CUST1"}
            Dim frmPricing As DBStructure.frmPricing = Open(Of DBStructure.frmPricing)("mnupricing_entry")
            Box(frmPricing, "txtPricingCode").PopulateDetails(lDealID)
            If sCustomer <> "" Then Box(frmPricing, "txtPricingTable_1").PopulateDetails(IDOf("Debtor", "DebtorNo", sCustomer))
            Box(frmPricing, "txtPricingTable_2").PopulateDetails(lGroupID)
            Ctl(Of Control)(frmPricing, "txtFixedValue").Text = If(sCustomer = "", "5", "4.5")
            Assert.Contains("The record has been saved.", Click(frmPricing, "btnSave"))
            frmPricing.Close()
        Next

        Dim frmListing As DBStructure.frmPricing_Listing = Open(Of DBStructure.frmPricing_Listing)("mnupricing_listing")
        ' Both codes are listed, GROUP_DEAL first, and the table grid then shows the lines of
        ' GROUP_DEAL.
        Assert.Equal({"GROUP_DEAL|Group deals", "PRODUCT_PRICE|Product prices"}, Shown(frmListing, "grdPricingCode"))
        Assert.Equal({"(non specific)|(non specific)|OIL|Oils|0.00|0.00|No maximum|5.00", "CUST1|First customer|OIL|Oils|0.00|0.00|No maximum|4.50"}, Shown(frmListing, "grdTables"))
        Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton)(frmListing, "rdoCustomer").Checked = True
        Box(frmListing, "txtPricingRef").PopulateDetails(IDOf("Debtor", "DebtorNo", "CUST1"))
        Assert.Equal({"OIL|Oils|0.00|0.00|No maximum|5.00", "OIL|Oils|0.00|0.00|No maximum|4.50"}, Shown(frmListing, "grdTables"))
        ' Every save's message was already read by Click, so anything left here would come from
        ' opening or filtering the listing.
        Assert.Equal("", gchlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub PromotionPrice_SavesAPromotionForAProductAndACustomer_AndOneForTheirGroups()
        ' The customer and product are inserted with only their code and name.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('CUST1', 'First customer')"))
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('PROD1', 'First product')"))
        Dim lCustomerGroupID As Long = Exec("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('CUSTOMER_GROUP', 'TRADE', 'Trade customers')")
        Dim lProductGroupID As Long = Exec("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('PRODUCT_GROUP', 'OIL', 'Oils')")

        Dim frmPromotion As DBStructure.frmPromotionPrice = Open(Of DBStructure.frmPromotionPrice)("mnupromotionprice")
        Assert.Contains(Ctl(Of Control)(frmPromotion, "lblCode").Text & " must not be empty", Click(frmPromotion, "btnSave"))
        ' For a new promotion the code can still be typed.
        Assert.False(Box(frmPromotion, "txtCode").Properties.ReadOnly)
        Box(frmPromotion, "txtCode").Text = "SUMMER"
        Ctl(Of Control)(frmPromotion, "txtDescription").Text = "Summer discount"
        ' Codes typed into the boxes the customer and product choices open are looked up as the user leaves them.
        TypeInto(Box(frmPromotion, "txtCustomer"), "CUST1")
        TypeInto(Box(frmPromotion, "txtProduct"), "PROD1")
        Ctl(Of Control)(frmPromotion, "txtDiscount").Text = "5"
        Assert.Contains("The record has been saved.", Click(frmPromotion, "btnSave"))

        ' The second promotion is entered on the same screen straight after the first is saved,
        ' starting from a new code.
        Box(frmPromotion, "txtCode").Text = "TRADE"
        Ctl(Of Control)(frmPromotion, "txtDescription").Text = "Trade oils"
        ' The group radio buttons switch the entry from a single customer and product to their
        ' groups.
        Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton)(frmPromotion, "rdoCustomerGroup").Checked = True
        Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton)(frmPromotion, "rdoProductGroup").Checked = True
        Box(frmPromotion, "txtCustomerGroup").PopulateDetails(lCustomerGroupID)
        Box(frmPromotion, "txtProductGroup").PopulateDetails(lProductGroupID)
        Ctl(Of Control)(frmPromotion, "txtDiscount").Text = "10"
        Assert.Contains("The record has been saved.", Click(frmPromotion, "btnSave"))

        ' Each is shown again as it was saved; a group's exclusions stand apart from the lines of several customers.
        Dim frmAgain As DBStructure.frmPromotionPrice = Open(Of DBStructure.frmPromotionPrice)("mnupromotionprice")
        ' Choosing a saved promotion by its ID reloads its fields; ".00" is stripped, so a
        ' discount shown as "5.00" compares as "5".
        Box(frmAgain, "txtCode").PopulateDetails(IDOf("PromotionPrice", "Code", "SUMMER"))
        Assert.Equal({"Summer discount", "CUST1", "PROD1", "5"}, {"txtDescription", "txtCustomer", "txtProduct", "txtDiscount"}.Select(Function(s) Ctl(Of Control)(frmAgain, s).Text.Replace(".00", "")))
        Box(frmAgain, "txtCode").PopulateDetails(IDOf("PromotionPrice", "Code", "TRADE"))
        Assert.Equal({"Trade oils", "TRADE", "OIL", "10"}, {"txtDescription", "txtCustomerGroup", "txtProductGroup", "txtDiscount"}.Select(Function(s) Ctl(Of Control)(frmAgain, s).Text.Replace(".00", "")))
        ' A customer-group promotion shows its exclusions; switching to several customers swaps
        ' them for the customer list.
        Assert.True(Ctl(Of Control)(frmAgain, "grpCustExclusions").Visible)
        Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton)(frmAgain, "rdoMultiCustomer").Checked = True
        Assert.Equal({True, False}, {Ctl(Of Control)(frmAgain, "grpCustomers").Visible, Ctl(Of Control)(frmAgain, "grpCustExclusions").Visible})
    End Sub

    <Fact>
    Public Sub PriceLevel_RefusesLevelsOutOfSequence_SavesAndShowsThem()
        Dim frmLevels As DBStructure.frmPriceLevel = Open(Of DBStructure.frmPriceLevel)("mnupricelevel")
        ' The grid's DataTable is edited directly, so the rows typed here are the ones the save
        ' reads.
        Dim dtbLevels As DataTable = Grid(frmLevels, "grdPriceLevel").Table
        ' The seeded MAX_PRICE_LEVEL preference (group PRICE_LEVEL) gives a new database its blank row to type in.
        Assert.Equal(1, dtbLevels.Rows.Count)
        Dim drwRetail As DataRow = dtbLevels.Rows(0)
        ' The colons put the four column sets of one row on one line.
        drwRetail("Code") = "RETAIL" : drwRetail("Description") = "Retail" : drwRetail("DiscountLevel") = 1 : drwRetail("DefaultDiscount") = 0
        Dim drwTrade As DataRow = dtbLevels.Rows.Add()
        drwTrade("Code") = "TRADE" : drwTrade("Description") = "Trade" : drwTrade("DiscountLevel") = 3 : drwTrade("DefaultDiscount") = 10
        ' Levels 1 and 3 leave out 2, so the save is refused and no row reaches the PriceLevel
        ' table.
        Assert.Contains("The price levels must be numbered in sequence, without gaps.", Click(frmLevels, "btnSave"))
        Assert.Equal(0, Rows("SELECT * FROM [PriceLevel]").Count)

        ' Renumbering TRADE to 2 closes the gap, and the same rows now save.
        drwTrade("DiscountLevel") = 2
        Assert.Contains("The record has been saved.", Click(frmLevels, "btnSave"))
        Dim frmAgain As DBStructure.frmPriceLevel = Open(Of DBStructure.frmPriceLevel)("mnupricelevel")
        ' A reopened screen reads the two saved levels back in level order.
        Assert.Equal({"RETAIL|Retail|1|0.00|0.00", "TRADE|Trade|2|10.00|0.00"}, Shown(frmAgain, "grdPriceLevel"))
    End Sub

    <Fact>
    Public Sub ConsolidatedFreight_IsNotPricedWithAConsignmentOnAManifestThatThisOneWasRemovedFrom()
        ' Two depots with their areas, a customer priced consolidated, and the removed status of manifest lines.
        For Each sDepot As String In {"SYD", "MEL"}
            ' The inner Insert runs first; the depot's value that Insert returns becomes the
            ' area's DepotID.
            Insert("INSERT INTO [PickupDeliveryArea] ([Code], [Description], [DepotID]) VALUES (@Code, @Code, @DepotID)",
                   New Hashtable From {{"@Code", sDepot}, {"@DepotID", Insert("INSERT INTO [TMS_Depot] ([Code], [Name]) VALUES (@Code, @Code)", New Hashtable From {{"@Code", sDepot}})}})
        Next
        ' AllowConsolidatedPricing is set so that only the manifest lines below decide whether the
        ' consignment is priced consolidated.
        Dim lDebtorID As Long = Insert("INSERT INTO [Debtor] ([DebtorNo], [DebtorName], [AllowConsolidatedPricing]) VALUES ('CUST1', 'First customer', 1)")
        ' The REMOVED manifest status carries the enum value in NumField1; its ID becomes the line
        ' status of the first consignment.
        Dim lRemovedID As Long = Insert("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MANIFEST_STATUS', 'REMOVED', 'Removed', @Removed)", New Hashtable From {{"@Removed", CInt(e_ManifestStatus.Removed)}})
        ' Two consignments to the same receiver on one delivery manifest, the first one taken off it again.
        Dim lstIDs As New List(Of Long)
        ' The first pass books the consignment whose manifest line is removed; the second books
        ' one whose line has the tracking Ready status ID.
        For Each lStatusID As Long In {lRemovedID, DBStructure.clsParamVar.GetID(gtypConnection, "TRACKING_STATUS", e_TrackingStatus.Ready)}
            ' SenderAreaID 1 and ReceiverAreaID 2 refer to the two areas inserted above, in that
            ' order.
            Dim typBooked As New LANTAVIA.Entities.cls_TMS_Consignment With {.Consignment_Date = Today, .PickupDate = Today, .DeliveryDate = Today.AddDays(1), .DebtorID = lDebtorID, .SenderName = "Sender", .ReceiverName = "Receiver",
                                                                             .FinancialStatusID = DBStructure.clsParamVar.GetID(gtypConnection, "CONSIGN_FIN_STATUS", eConsignFinStatus.Entered),
                                                                             .SenderAddress = New LANTAVIA.Entities.cls_Address With {.Address = "1 George St", .Suburb = "Sydney", .Postcode = "2000"},
                                                                             .ReceiverAddress = New LANTAVIA.Entities.cls_Address With {.Address = "1 Collins St", .Suburb = "Melbourne", .Postcode = "3000"},
                                                                             .SenderAreaID = 1, .ReceiverAreaID = 2, .EnteredByID = gchlHandler.UserID, .DateEntered = Now, .LastUserID = gchlHandler.UserID, .LastUpdated = Now,
                                                                             .ConsignmentLines = {New LANTAVIA.Entities.cls_TMS_ConsignmentLine With {.LineNumber = "1", .Description = "Cartons", .Items = 3, .Weight = 40}}}
            ' Depot fields are filled from the area IDs before the insert.
            DBStructure.clsConsignment.PopulateAreaDepots(typBooked, gtypConnection, False)
            Assert.True(DBStructure.clsConsignment.InsertConsignment(typBooked, gtypConnection))
            ' InsertConsignment sets the new ID on the entity, which the manifest line below and
            ' the reload both use.
            lstIDs.Add(typBooked.ID)
            ' Both consignments go on manifest 1 as delivery lines, with the same receiver.
            Insert("INSERT INTO [TMS_ManifestLine] ([ManifestID], [ConsignmentID], [LineStatusID], [ManifestType]) VALUES (1, @ID, @Status, @Delivery)",
                   New Hashtable From {{"@ID", typBooked.ID}, {"@Status", lStatusID}, {"@Delivery", CInt(e_ManifestType.Delivery)}})
        Next
        ' The first (removed) consignment is read back from the database, so pricing sees it as
        ' stored.
        Dim typConsignment As LANTAVIA.Entities.cls_TMS_Consignment = DBStructure.clsConsignment.GetConsignment(lstIDs(0), gtypConnection, False, True)

        DBStructure.clsPricingInstance.GetConsignmentPricing(gtypConnection).ConsignmentPricing(typConsignment)

        ' The other consignment on the manifest does not make this one consolidated, because this
        ' one's line is removed.
        Assert.Equal(YesNoType.No, typConsignment.ConsolidatedPricingFlag)
    End Sub

    <Fact>
    Public Sub PricingMethodPriority_ListsTheSeededMethods_RefusesAGap_SavesAnotherOrder()
        Dim frmPriority As DBStructure.frmPricingMethodPriority = Open(Of DBStructure.frmPricingMethodPriority)("mnupricingmethodpriority_edit")
        ' The new database lists 19 seeded methods, with LIST_PRICE first at priority 1.
        Assert.Equal(19, Shown(frmPriority, "grdPricingMethodPriority").Count)
        Assert.StartsWith("LIST_PRICE|List price|1", Shown(frmPriority, "grdPricingMethodPriority")(0))
        ' Priority 21 leaves a gap in the numbering, which the save refuses.
        Grid(frmPriority, "grdPricingMethodPriority").Table.Select("[Code] = 'LIST_PRICE'")(0)("Priority") = 21
        Assert.Contains("The priorities must be numbered in sequence, without gaps.", Click(frmPriority, "btnSave"))
        ' Mono's DataView does not re-sort rows changed under the Sort that the refusal left set: a new screen.
        frmPriority.Close()
        frmPriority = Open(Of DBStructure.frmPricingMethodPriority)("mnupricingmethodpriority_edit")
        Dim dtbPriority As DataTable = Grid(frmPriority, "grdPricingMethodPriority").Table
        dtbPriority.Select("[Code] = 'LIST_PRICE'")(0)("Priority") = 2
        ' Swapping 1 and 2 keeps the numbering gap-free, so this order saves.
        dtbPriority.Select("[Code] = 'PRICE_LEVEL'")(0)("Priority") = 1
        Assert.Contains("The record has been saved.", Click(frmPriority, "btnSave"))
        frmPriority.Close()
        Dim lstShown As List(Of String) = Shown(Open(Of DBStructure.frmPricingMethodPriority)("mnupricingmethodpriority_edit"), "grdPricingMethodPriority")
        ' The reopened screen lists the methods by priority, so the swapped pair leads.
        Assert.Equal({"PRICE_LEVEL", "LIST_PRICE"}, lstShown.Take(2).Select(Function(sRow) sRow.Split("|"c)(0)))
    End Sub

    <Fact>
    Public Sub Rounding_RefusesADigitWithoutDirection_SavesTwiceAndShowsOneRuleADigit()
        ' The ID of the ROUNDING_DIRECTION row whose NumField1 holds the Up enum value.
        Dim lUpID As Long = CLng(Scalar("SELECT [ID] FROM [Param] WHERE [Param] = 'ROUNDING_DIRECTION' AND [NumField1] = @Value", New Hashtable From {{"@Value", CInt(enumRoundingDirection.Up)}}))
        Dim frmRounding As DBStructure.frmRounding = Open(Of DBStructure.frmRounding)("mnurounding")
        Dim dtvRounding As DataView = Grid(frmRounding, "grdRounding")
        ' The new screen's digit rows have no direction yet, so the first save is refused.
        Assert.Contains("Please choose a rounding direction for every digit.", Click(frmRounding, "btnSave"))
        For Each drvDigit As DataRowView In dtvRounding
            drvDigit("DirectionID") = lUpID
            drvDigit("DirectionCode") = "Up"
            ' Digits below 5 round to 0 and the rest to 10; for example, digit 3 gives 0 and digit
            ' 7 gives 10.
            drvDigit("NearestValue") = If(CInt(drvDigit("Digit")) < 5, 0, 10)
        Next
        Assert.Contains("The record has been saved.", Click(frmRounding, "btnSave"))
        ' Row 5 of the view is digit 5, as the later check of lstShown(5) confirms; it is changed
        ' to Down towards 20 and saved again on the same screen.
        dtvRounding(5)("DirectionID") = CLng(Scalar("SELECT [ID] FROM [Param] WHERE [Param] = 'ROUNDING_DIRECTION' AND [NumField1] = @Value", New Hashtable From {{"@Value", CInt(enumRoundingDirection.Down)}}))
        dtvRounding(5)("DirectionCode") = "Down"
        dtvRounding(5)("NearestValue") = 20
        Assert.Contains("The record has been saved.", Click(frmRounding, "btnSave"))
        Dim lstShown As List(Of String) = Shown(Open(Of DBStructure.frmRounding)("mnurounding"), "grdRounding")
        ' After two saves there is still one rule per digit: the tenth shown row is digit 9, so
        ' digit 5's rule was replaced rather than added.
        Assert.Equal({"0|Up|0", "5|Down|20", "9|Up|10"}, {lstShown(0), lstShown(5), lstShown(9)})
    End Sub

    <Fact>
    Public Sub CustomerRatePrinting_RefusesNoCustomer_PrintsForTheChosenOne()
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('CUST1', 'First customer')"))
        Dim frmRates As DBStructure.frmCustomerRatePrinting = Open(Of DBStructure.frmCustomerRatePrinting)("mnucustomerrateprinting")
        ' The refusal names the customer field by its label text, and Print stays False.
        Assert.Contains(Ctl(Of Control)(frmRates, "lblCustomer").Text, Click(frmRates, "btnPrint"))
        Assert.False(frmRates.Print)
        ' The only debtor row is picked by its ID.
        Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)(frmRates, "txtCustomer").PopulateDetails(CLng(Rows("SELECT [ID] FROM [Debtor]")(0)(0)))
        Click(frmRates, "btnPrint")
        Assert.True(frmRates.Print)
        ' The dialog hands back the chosen customer's ID for the caller to print.
        Assert.Equal(CLng(Rows("SELECT [ID] FROM [Debtor]")(0)(0)), frmRates.CustomerID)
    End Sub

    <Fact>
    Public Sub ClientPreferences_TheSeededPricingGroupIsSetByAnAdminAndAUser_AndListedWithItsValues()
        ' The seeded PRICING preference group, opened in edit mode by the setup below.
        Dim lGroupID As Long = CLng(Rows("SELECT [ID] FROM [Param] WHERE [Param] = 'CLIENT_PREFERENCES_GROUPNAME' AND [Code] = 'PRICING'")(0)(0))
        ' Mode and group must be in place before Show, which is why they go through Open's setup
        ' rather than being set afterwards.
        Dim actGroup As Action(Of DBStructure.frmClientPreferences) = Sub(frm)
                                                                          frm.Mode = enumFormOpeningMode.Edit
                                                                          frm.GroupNameID = lGroupID
                                                                          frm.GroupName = "PRICING"
                                                                      End Sub
        Dim lYesID As Long = YesNoID(YesNoType.Yes)
        ' Open's form type is inferred from the setup's parameter type.
        Dim frmPrefs As DBStructure.frmClientPreferences = Open("mnuclientpreferences", actGroup)
        Assert.Equal("No", Box(frmPrefs, "txtDefault_SHOW_PRICING_COMMENTS").Text)
        Box(frmPrefs, "txtDefault_SHOW_PRICING_COMMENTS").PopulateDetails(lYesID)
        Assert.Contains("The record has been saved.", Click(frmPrefs, "btnSave"))
        frmPrefs.Close()
        ' A reopened screen shows the saved Yes.
        Assert.Equal("Yes", Box(Open("mnuclientpreferences", actGroup), "txtDefault_SHOW_PRICING_COMMENTS").Text)
        ' The pricing screen keeps a price's comments once the preference is Yes.
        Assert.True(Ctl(Of Control)(Open(Of DBStructure.frmPricing)("mnupricing_entry"), "txtComments").Visible)

        ' The user's screen lists the seeded fields users may set and saves them the same way.
        Dim frmUser As DBStructure.frmClientPreferencesUser = Open(Of DBStructure.frmClientPreferencesUser)("mnuclientpreferencesuser_edit")
        ' The user screen shows the admin's Yes for comments and the seeded No for prices
        ' including GST.
        Assert.Equal({"Yes", "No"}, {Box(frmUser, "txtDefault_SHOW_PRICING_COMMENTS").Text, Box(frmUser, "txtDefault_SHOW_PRICES_INCLUDING_GST").Text})
        ' What the screens read of a preference follows the user's save at once.
        Assert.Equal(YesNoType.No, DBStructure.clsClientPreferences.GetClientPrefYesNo("SHOW_PRICES_INCLUDING_GST", gtypConnection))
        Box(frmUser, "txtDefault_SHOW_PRICES_INCLUDING_GST").PopulateDetails(lYesID)
        Assert.Contains("The record has been saved.", Click(frmUser, "btnSave"))
        ' The value read right after the user's save is already Yes, without reopening anything.
        Assert.Equal(YesNoType.Yes, DBStructure.clsClientPreferences.GetClientPrefYesNo("SHOW_PRICES_INCLUDING_GST", gtypConnection))

        Dim frmValues As DBStructure.frmClientPrefValuesListing = Open(Of DBStructure.frmClientPrefValuesListing)("mnuclientprefvalues_listing")
        ' Each row lists the field, its group, its description and two values; MAX_PRICE_LEVEL's
        ' second value is blank.
        Assert.Contains("SHOW_PRICES_INCLUDING_GST|PRICING|Show price level prices including tax|Yes|Yes", Shown(frmValues, "dgListing"))
        Assert.Contains("SHOW_PRICING_COMMENTS|PRICING|Show the comments of a price|Yes|Yes", Shown(frmValues, "dgListing"))
        Assert.Contains("MAX_PRICE_LEVEL|PRICE_LEVEL|Maximum number of price levels|10|", Shown(frmValues, "dgListing"))
    End Sub

    Private Shared Function YesNoID(ByVal eValue As YesNoType) As Long
        ' The YESNO Param row whose NumField1 holds the enum's integer value.
        Return CLng(Scalar("SELECT [ID] FROM [Param] WHERE [Param] = 'YESNO' AND [NumField1] = @Value", New Hashtable From {{"@Value", CInt(eValue)}}))
    End Function

    <Fact>
    Public Sub SmallDialogs_RefuseBadInput_AndHandBackWhatWasEntered()
        ' Label and numeric check are set before Show, so Load builds the input row with them.
        Dim frmValue As DBStructure.frmGetValue = Open(Of DBStructure.frmGetValue)("mnugetvalue", Sub(frm)
                                                                                                      frm.StandardLabel = "Quantity"
                                                                                                      frm.StandardNumeric = True
                                                                                                  End Sub)
        Ctl(Of Control)(frmValue, "txtStandard").Text = "abc"
        ' The refusal names the field by the label given in setup.
        Assert.Contains("Quantity must be a number.", Click(frmValue, "btnSave"))
        Ctl(Of Control)(frmValue, "txtStandard").Text = "007"
        Click(frmValue, "btnSave")
        ' The value handed back is the number's text, so "007" comes back as "7".
        Assert.Equal("7", frmValue.StandardValue)
        Assert.False(frmValue.CancelPressed)
        ' A message set before the label, while the form is not yet shown, keeps the input row below it.
        frmValue = Open(Of DBStructure.frmGetValue)("mnugetvalue", Sub(frm)
                                                                   frm.Message = "How many boxes?"
                                                                   frm.StandardLabel = "Quantity"
                                                               End Sub)
        ' The input row sits 3 pixels below the message label.
        Assert.Equal(Ctl(Of Control)(frmValue, "lblMessage").Bottom + 3, Ctl(Of Control)(frmValue, "txtStandard").Top)

        Dim frmNumber As DBStructure.frmNumberSelection = Open(Of DBStructure.frmNumberSelection)("mnunumberselection", Sub(frm) frm.MaximumNumber = 10)
        Ctl(Of Control)(frmNumber, "txtNumber").Text = "11"
        ' With a maximum of 10, 11 is refused and 4 is accepted and handed back.
        Assert.Contains("The number is outside the allowed range.", Click(frmNumber, "btnSave"))
        Ctl(Of Control)(frmNumber, "txtNumber").Text = "4"
        Click(frmNumber, "btnSave")
        Assert.True(frmNumber.Successful)
        Assert.Equal(4, frmNumber.EnteredNumber)
        ' A fractional default saved unedited under a comma-decimal culture keeps its fraction.
        Dim culSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE the default 2.5 is displayed as "2,5", which the unedited save must read
        ' back as 2.5 rather than 25.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            frmNumber = Open(Of DBStructure.frmNumberSelection)("mnunumberselection", Sub(frm) frm.DefaultNumber = 2.5)
            Click(frmNumber, "btnSave")
        Finally
            ' The thread's culture is restored in Finally, so a failing Open or Click cannot leave
            ' later tests on de-DE.
            Threading.Thread.CurrentThread.CurrentCulture = culSaved
        End Try
        Assert.Equal(2.5, frmNumber.EnteredNumber)

        Dim frmQuestion As DBStructure.frmQuestionBox = Open(Of DBStructure.frmQuestionBox)("mnuquestionbox", Sub(frm)
                                                                                                             frm.LoadMessage("Which one?")
                                                                                                             ' The buttons are named btnResponse_1, btnResponse_2
                                                                                                             ' and so on in the order given, and ButtonResponse
                                                                                                             ' returns the clicked button's position.
                                                                                                             frm.LoadButtons(True, 10, {"First", "Second"})
                                                                                                         End Sub)
        Assert.Equal("Which one?", Ctl(Of Control)(frmQuestion, "lblMessage").Text)
        Click(frmQuestion, "btnResponse_2")
        Assert.Equal(2, frmQuestion.ButtonResponse)
    End Sub

    <Fact>
    Public Sub ProductPriceLevels_SavesAProductsPricesAtTwoLevels_AndListsThemAgain()
        ' Two levels are inserted directly, numbered 1 and 2, so they pass the sequence rule.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [PriceLevel] ([Code], [Description], [DiscountLevel]) VALUES ('RETAIL', 'Retail', 1), ('TRADE', 'Trade', 2)"))
        Dim lUnitID As Long = Exec("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('UNIT_OF_MEASURE', 'EA', 'Each')")
        ' The sales unit comes from the Param row just added, and the principal from the enum.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([PrincipalID], [Code], [LongDescription], [Sales_UOMID]) VALUES (@Principal, 'PROD1', 'First product', @Unit)",
                                                        New Hashtable From {{"@Unit", lUnitID}, {"@Principal", CLng(e_IMS_PrincipalID.IMS_PrincipalID)}}))
        ' Every product (here only PROD1) gets its sales unit as a saleable alternative with
        ' conversion 1.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty], [Saleable]) SELECT [ID], @Unit, 1, 1 FROM [Product]", New Hashtable From {{"@Unit", lUnitID}}))

        Dim frmLevels As DBStructure.frmProductPriceLevels = Open(Of DBStructure.frmProductPriceLevels)("mnuproductpricelevels_entry")
        ' Listing the products fills the grid with one row per product and unit.
        Click(frmLevels, "btnListProducts")
        Dim dtvPrices As DataView = Grid(frmLevels, "grdPriceLevel")
        ' Each price level has its own column, named by the level's ID as text; row 0 is PROD1.
        dtvPrices(0)(IDOf("PriceLevel", "Code", "RETAIL").ToString) = 9.95D
        dtvPrices(0)(IDOf("PriceLevel", "Code", "TRADE").ToString) = 8.5D
        ' The save asks a question; True means a box appeared and was answered Yes.
        Assert.True(ClickAnswering(frmLevels, "btnSave", "Yes"))

        Dim frmAgain As DBStructure.frmProductPriceLevels = Open(Of DBStructure.frmProductPriceLevels)("mnuproductpricelevels_entry")
        Click(frmAgain, "btnListProducts")
        ' The row holds code, description, a blank column, unit, today's effective date, two zero
        ' columns and then the two level prices, all to six decimals.
        Assert.Equal({"PROD1|First product||EA|" & Today.ToString("dd/MM/yyyy") & "|0.000000|0.000000|9.950000|8.500000"}, Shown(frmAgain, "grdPriceLevel"))

        ' The listing of one product's unit shows its price at each level, and with SHOW_PRICES_INCLUDING_GST Yes, with the default tax (GST 10%).
        Assert.True(gtypConnection.dbcConnector.ExecSQL("UPDATE [ClientPreferences] SET [DefaultID] = @Yes WHERE [FieldName] = 'SHOW_PRICES_INCLUDING_GST'", New Hashtable From {{"@Yes", YesNoID(YesNoType.Yes)}}))
        ' Product, unit and effective date are set before Show, so Load lists the prices for them.
        Dim frmListing As DBStructure.frmProductPriceLevelsListing = Open(Of DBStructure.frmProductPriceLevelsListing)("mnuproductpricelevels_listing", Sub(frm)
                                                                                                                                                   frm.ProductID = IDOf("Product", "Code", "PROD1")
                                                                                                                                                   frm.UOMID = lUnitID
                                                                                                                                                   frm.EffectiveDate = Now
                                                                                                                                               End Sub)
        ' Each level shows its price, then the price with tax: 9.95 × 1.1 = 10.945 and 8.50 × 1.1
        ' = 9.35.
        Assert.Equal({"RETAIL|Retail|9.95|10.945|" & Today.ToString("dd/MM/yyyy"), "TRADE|Trade|8.50|9.35|" & Today.ToString("dd/MM/yyyy")}, Shown(frmListing, "dgListing"))
    End Sub

End Class
