Imports Client
Imports LANTAVIA.Enums

''' <summary>
''' The pricing and preference screens of 004 (jobs 8 to 15) as the client's menu opens them, each
''' test on a new stand-in database (PricingTestN) with the seed user logged in.
''' </summary>
Public Class PricingTests
    Implements IDisposable

    Private ReadOnly _sFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly _frmMain As frmMenu

    Private Shared _iTest As Integer

    Public Sub New()
        Environment.CurrentDirectory = _sFolder
        ' A database of its own per test: 004 keeps client preferences cached by database name, and the
        ' stand-in's write-ahead log of a deleted database would be replayed into a new one of that name.
        _iTest += 1
        Dim sDatabase As String = "PricingTest" & _iTest
        For Each sFile As String In {".sqlite", ".sqlite-wal", ".sqlite-shm"}
            File.Delete(Path.Combine(_sFolder, sDatabase & sFile))
        Next
        Dim typServerInfo As New IniFile.cls_ServerInfo
        typServerInfo.Databases.Add(New IniFile.cls_Database With {.ClientIPAddress = "127.0.0.1", .DatabaseName = sDatabase})
        Assert.True(New IniFile.Processor(New CentralHandlerLibrary.Handler("Test", True, 0, False, "", "")).WriteIniFile(typServerInfo))
        Assert.True(Mod_Start.Initialise())
        gchlHandler.SuppressMessages = True
        Assert.True(gsecSecurity.Login("admin", "admin", False))
        _frmMain = New frmMenu
        gchlHandler.ApplicationObject = _frmMain
        gchlHandler.GetMessageHistory()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).ToList
            frmOpen.Close()
        Next
        _frmMain.Dispose()
    End Sub

    ''' <summary>The menu's screen, set up by actSetup (as its caller would) and shown (its Load run).</summary>
    Private Function Open(Of T As Form)(ByVal sMenuName As String, Optional ByVal actSetup As Action(Of T) = Nothing) As T
        Dim frmScreen As T = CType(_frmMain.GetMenuForm(sMenuName, False), T)
        If actSetup IsNot Nothing Then actSetup(frmScreen)
        frmScreen.Show()
        Application.DoEvents()
        Return frmScreen
    End Function

    Private Shared Function Ctl(Of T As Control)(ByVal frmForm As Form, ByVal sName As String) As T
        Return CType(frmForm.Controls.Find(sName, True)(0), T)
    End Function

    Private Shared Function Click(ByVal frmForm As Form, ByVal sButton As String) As String
        Ctl(Of Control)(frmForm, sButton).GetType.GetMethod("PerformClick").Invoke(Ctl(Of Control)(frmForm, sButton), Nothing)
        Application.DoEvents()
        Return gchlHandler.GetMessageHistory()
    End Function

    ''' <summary>Clicks sButton with the messages shown, answering each box that opens with its button sAnswer.</summary>
    Private Shared Function ClickAnswering(ByVal frmForm As Form, ByVal sButton As String, ByVal sAnswer As String) As Boolean
        Dim bAnswered As Boolean = False
        gchlHandler.SuppressMessages = False
        Using tmrPoll As New Timer With {.Interval = 100}
            AddHandler tmrPoll.Tick, Sub()
                                         Dim frmBox As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
                                         If frmBox Is Nothing Then Exit Sub
                                         Dim btnAnswer As Button = frmBox.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = sAnswer)
                                         bAnswered = bAnswered Or btnAnswer IsNot Nothing
                                         If btnAnswer IsNot Nothing Then btnAnswer.PerformClick() Else frmBox.Close()
                                     End Sub
            tmrPoll.Start()
            Ctl(Of Button)(frmForm, sButton).PerformClick()
            tmrPoll.Stop()
        End Using
        gchlHandler.SuppressMessages = True
        Return bAnswered
    End Function

    Private Shared Function Exec(ByVal sSQL As String, Optional ByVal htbParams As Hashtable = Nothing) As Long
        With gtypConnection.dbcConnector
            If htbParams Is Nothing Then Assert.True(.ExecSQL(sSQL)) Else Assert.True(.ExecSQL(sSQL, htbParams))
            Return CLng(.GetDataSet("SELECT MAX([ID]) FROM [Param]").Tables(0).Rows(0)(0))
        End With
    End Function

    Private Shared Function Rows(ByVal sSQL As String) As DataRowCollection
        Return gtypConnection.dbcConnector.GetDataSet(sSQL).Tables(0).Rows
    End Function

    ''' <summary>A pricing code on one table (the customers), priced by quantity break; lCustomerID is its customer CUST1.</summary>
    Private Shared Function AddCustomerPricingCode(ByRef lCustomerID As Long) As Long
        Dim lEnumID As Long = Exec("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', @Enum, 'Customer', @Enum, 'Customer')",
                                   New Hashtable From {{"@Enum", CInt(enumPricingTableType.Debtor)}})
        Dim lTableID As Long = Exec("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PRICING_TABLE', 'DEBTOR', 'Customer', @Enum)", New Hashtable From {{"@Enum", lEnumID}})
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('CUST1', 'First customer')"))
        lCustomerID = CLng(Rows("SELECT [ID] FROM [Debtor] WHERE [DebtorNo] = 'CUST1'")(0)(0))
        Return Exec("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [FlagField1], [TextField3]) VALUES ('PRICING_CODE', 'CUSTRATE', 'Customer rate', @Table, 1, @Type)",
                    New Hashtable From {{"@Table", lTableID}, {"@Type", CInt(enumPricingType.TMS_Pricing)}})
    End Function

    <Fact>
    Public Sub Pricing_SavesACodesPriceWithTwoQuantityBreaks_AndShowsItAgain()
        Dim lCustomerID As Long
        Dim lCodeID As Long = AddCustomerPricingCode(lCustomerID)

        Dim frmPricing As DBStructure.frmPricing = Open(Of DBStructure.frmPricing)("mnupricing_entry")
        Assert.Contains(Ctl(Of Control)(frmPricing, "lblPricingCode").Text & " must not be empty", Click(frmPricing, "btnSave"))
        Assert.Equal(0, Rows("SELECT * FROM [PricingHeader]").Count)

        Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)(frmPricing, "txtPricingCode").PopulateDetails(lCodeID)
        Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)(frmPricing, "txtPricingTable_1").PopulateDetails(lCustomerID)
        Ctl(Of Control)(frmPricing, "txtFixedValue").Text = "12.5"
        Dim dtvBreaks As DataView = CType(Ctl(Of LANTAVIAGrid.XtraDBGrid)(frmPricing, "grdQtyBreak").DataSource, DataView)
        dtvBreaks.Table.Rows.Clear()
        dtvBreaks.Table.Rows.Add(1D, "", 0D, 3D)
        dtvBreaks.Table.Rows.Add(10D, "", 0D, 2.5D)
        Dim sSaved As String = Click(frmPricing, "btnSave")
        Assert.Contains("The record has been saved.", sSaved)
        Assert.Equal(1, Rows("SELECT * FROM [PricingHeader]").Count)

        Dim frmAgain As DBStructure.frmPricing = Open(Of DBStructure.frmPricing)("mnupricing_entry")
        Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)(frmAgain, "txtPricingCode").PopulateDetails(lCodeID)
        Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)(frmAgain, "txtPricingTable_1").PopulateDetails(lCustomerID)
        Assert.Equal(12.5, Val(Ctl(Of Control)(frmAgain, "txtFixedValue").Text))
        Dim lstBreaks = CType(Ctl(Of LANTAVIAGrid.XtraDBGrid)(frmAgain, "grdQtyBreak").DataSource, DataView).Cast(Of DataRowView).Where(Function(r) Not IsDBNull(r("QtyFrom"))).Select(Function(r) CDec(r("QtyFrom")) & "-" & r("QtyTo").ToString & "@" & CDec(r("ValuePerUnit"))).ToList
        Assert.Equal({"1-10@3", "10-@2.5"}, lstBreaks)
    End Sub

    <Fact>
    Public Sub PromotionPrice_SavesAPromotionForAProductAndACustomer_AndShowsItAgain()
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('CUST1', 'First customer')"))
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription]) VALUES ('PROD1', 'First product')"))
        Dim lDebtorID As Long = CLng(Rows("SELECT [ID] FROM [Debtor] WHERE [DebtorNo] = 'CUST1'")(0)(0))
        Dim lProductID As Long = CLng(Rows("SELECT [ID] FROM [Product] WHERE [Code] = 'PROD1'")(0)(0))

        Dim frmPromotion As DBStructure.frmPromotionPrice = Open(Of DBStructure.frmPromotionPrice)("mnupromotionprice")
        Assert.Contains(Ctl(Of Control)(frmPromotion, "lblCode").Text & " must not be empty", Click(frmPromotion, "btnSave"))
        Ctl(Of Control)(frmPromotion, "txtCode").Text = "SUMMER"
        Ctl(Of Control)(frmPromotion, "txtDescription").Text = "Summer discount"
        Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)(frmPromotion, "txtCustomer").PopulateDetails(lDebtorID)
        Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)(frmPromotion, "txtProduct").PopulateDetails(lProductID)
        Ctl(Of Control)(frmPromotion, "txtDiscount").Text = "5"
        Assert.Contains("The record has been saved.", Click(frmPromotion, "btnSave"))
        Dim drwSaved As DataRow = Rows("SELECT * FROM [PromotionPrice]").Cast(Of DataRow).Single
        Assert.Equal({lDebtorID, lProductID}, {CLng(drwSaved("CustomerID")), CLng(drwSaved("ProductID"))})

        Dim frmAgain As DBStructure.frmPromotionPrice = Open(Of DBStructure.frmPromotionPrice)("mnupromotionprice")
        Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)(frmAgain, "txtCode").PopulateDetails(CLng(drwSaved("ID")))
        Assert.Equal("Summer discount", Ctl(Of Control)(frmAgain, "txtDescription").Text)
        Assert.Equal(lDebtorID, Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)(frmAgain, "txtCustomer").ID)
        Assert.Equal(lProductID, Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)(frmAgain, "txtProduct").ID)
        Assert.Equal(5, Val(Ctl(Of Control)(frmAgain, "txtDiscount").Text))
    End Sub

    Private Shared Function Grid(ByVal frmForm As Form, ByVal sGrid As String) As DataView
        Return CType(Ctl(Of LANTAVIAGrid.XtraDBGrid)(frmForm, sGrid).DataSource, DataView)
    End Function

    <Fact>
    Public Sub PriceLevel_RefusesLevelsOutOfSequence_SavesAndReloadsThem()
        Dim frmLevels As DBStructure.frmPriceLevel = Open(Of DBStructure.frmPriceLevel)("mnupricelevel")
        Dim dtbLevels As DataTable = Grid(frmLevels, "grdPriceLevel").Table
        ' The seeded MAX_PRICE_LEVEL preference (group PRICE_LEVEL) gives a new database its blank row to type in.
        Assert.Equal(1, dtbLevels.Rows.Count)
        Dim drwRetail As DataRow = dtbLevels.Rows(0)
        drwRetail("Code") = "RETAIL" : drwRetail("Description") = "Retail" : drwRetail("DiscountLevel") = 1 : drwRetail("DefaultDiscount") = 0
        Dim drwTrade As DataRow = dtbLevels.Rows.Add()
        drwTrade("Code") = "TRADE" : drwTrade("Description") = "Trade" : drwTrade("DiscountLevel") = 3 : drwTrade("DefaultDiscount") = 10
        Assert.Contains("The price levels must be numbered in sequence, without gaps.", Click(frmLevels, "btnSave"))
        Assert.Equal(0, Rows("SELECT * FROM [PriceLevel]").Count)

        drwTrade("DiscountLevel") = 2
        Assert.Contains("The record has been saved.", Click(frmLevels, "btnSave"))
        Dim frmAgain As DBStructure.frmPriceLevel = Open(Of DBStructure.frmPriceLevel)("mnupricelevel")
        Assert.Equal({"RETAIL:1", "TRADE:2"}, Grid(frmAgain, "grdPriceLevel").Cast(Of DataRowView).Where(Function(r) r("Code").ToString <> "").Select(Function(r) r("Code").ToString & ":" & r("DiscountLevel").ToString))
    End Sub

    <Fact>
    Public Sub PricingMethodPriority_RefusesAGapInThePriorities_SavesAndReloadsThem()
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID]) VALUES ('CONTRACT', 'Contract price', 1, 1), ('LEVEL', 'Price level', 2, 2)"))
        Dim frmPriority As DBStructure.frmPricingMethodPriority = Open(Of DBStructure.frmPricingMethodPriority)("mnupricingmethodpriority_edit")
        Dim dtvPriority As DataView = Grid(frmPriority, "grdPricingMethodPriority")
        Assert.Equal(2, dtvPriority.Count)
        dtvPriority(0)("Priority") = 4
        Assert.Contains("The priorities must be numbered in sequence, without gaps.", Click(frmPriority, "btnSave"))
        ' Mono's DataView does not re-sort rows changed under the Sort that the refusal left set: a new screen.
        frmPriority.Close()
        frmPriority = Open(Of DBStructure.frmPricingMethodPriority)("mnupricingmethodpriority_edit")
        dtvPriority = Grid(frmPriority, "grdPricingMethodPriority")
        dtvPriority.Table.Select("[Code] = 'CONTRACT'")(0)("Priority") = 2
        dtvPriority.Table.Select("[Code] = 'LEVEL'")(0)("Priority") = 1
        Assert.Contains("The record has been saved.", Click(frmPriority, "btnSave"))
        Assert.Equal({"LEVEL", "CONTRACT"}, Rows("SELECT [Code] FROM [PricingMethodPriority] ORDER BY [Priority]").Cast(Of DataRow).Select(Function(r) r(0).ToString))
    End Sub

    <Fact>
    Public Sub Rounding_RefusesADigitWithoutDirection_SavesAndReloadsTheRules()
        Dim lUpID As Long = Exec("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ROUNDING_DIRECTION', 'UP', 'Up', @Up)", New Hashtable From {{"@Up", CInt(enumRoundingDirection.Up)}})
        Dim frmRounding As DBStructure.frmRounding = Open(Of DBStructure.frmRounding)("mnurounding")
        Dim dtvRounding As DataView = Grid(frmRounding, "grdRounding")
        Assert.Contains("Please choose a rounding direction for every digit.", Click(frmRounding, "btnSave"))
        For Each drvDigit As DataRowView In dtvRounding
            drvDigit("DirectionID") = lUpID
            drvDigit("DirectionCode") = "UP"
            drvDigit("NearestValue") = If(CInt(drvDigit("Digit")) < 5, 0, 10)
        Next
        Assert.Contains("The record has been saved.", Click(frmRounding, "btnSave"))
        Dim frmAgain As DBStructure.frmRounding = Open(Of DBStructure.frmRounding)("mnurounding")
        Assert.Equal(Enumerable.Range(0, 10).Select(Function(i) i & ":UP:" & If(i < 5, 0, 10)), Grid(frmAgain, "grdRounding").Cast(Of DataRowView).Take(10).Select(Function(r) r("Digit").ToString & ":" & r("DirectionCode").ToString & ":" & r("NearestValue").ToString))
    End Sub

    <Fact>
    Public Sub CustomerRatePrinting_RefusesNoCustomer_PrintsForTheChosenOne()
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Debtor] ([DebtorNo], [DebtorName]) VALUES ('CUST1', 'First customer')"))
        Dim frmRates As DBStructure.frmCustomerRatePrinting = Open(Of DBStructure.frmCustomerRatePrinting)("mnucustomerrateprinting")
        Assert.Contains(Ctl(Of Control)(frmRates, "lblCustomer").Text, Click(frmRates, "btnPrint"))
        Assert.False(frmRates.Print)
        Ctl(Of LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)(frmRates, "txtCustomer").PopulateDetails(CLng(Rows("SELECT [ID] FROM [Debtor]")(0)(0)))
        Click(frmRates, "btnPrint")
        Assert.True(frmRates.Print)
        Assert.Equal(CLng(Rows("SELECT [ID] FROM [Debtor]")(0)(0)), frmRates.CustomerID)
    End Sub

    <Fact>
    Public Sub ClientPreferences_SaveAGroupsDefaults_AndShowThemAgain()
        Dim lGroupID As Long = Exec("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('CLIENT_PREFERENCES_GROUPNAME', 'ROUNDING', 'Rounding')")
        Exec("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1], [FlagField1], [FlagField2], [FlagField3], [LastUpdated]) VALUES ('CLIENT_PREFERENCES_FIELDS', 'ROUND_DIGITS', 'Rounding digits', @Group, '', 1, 0, 0, @Now)",
             New Hashtable From {{"@Group", lGroupID}, {"@Now", Now}})
        Dim actGroup As Action(Of DBStructure.frmClientPreferences) = Sub(frm)
                                                                          frm.Mode = enumFormOpeningMode.Edit
                                                                          frm.GroupNameID = lGroupID
                                                                          frm.GroupName = "ROUNDING"
                                                                      End Sub
        Dim frmPrefs As DBStructure.frmClientPreferences = Open("mnuclientpreferences", actGroup)
        Ctl(Of Control)(frmPrefs, "txtDefault_ROUND_DIGITS").Text = "2"
        Assert.Contains("The record has been saved.", Click(frmPrefs, "btnSave"))
        frmPrefs.Close()
        Assert.Equal("2", Open("mnuclientpreferences", actGroup).Controls.Find("txtDefault_ROUND_DIGITS", True)(0).Text)

        ' The user's screen lists the fields users may set (FlagField1) and saves them the same way.
        Dim frmUser As DBStructure.frmClientPreferencesUser = Open(Of DBStructure.frmClientPreferencesUser)("mnuclientpreferencesuser_edit")
        Assert.Equal("2", Ctl(Of Control)(frmUser, "txtDefault_ROUND_DIGITS").Text)
        Ctl(Of Control)(frmUser, "txtDefault_ROUND_DIGITS").Text = "3"
        Assert.Contains("The record has been saved.", Click(frmUser, "btnSave"))
        Assert.Equal({3L}, Rows("SELECT [DefaultID] FROM [ClientPreferences] WHERE [FieldName] = 'ROUND_DIGITS'").Cast(Of DataRow).Select(Function(r) CLng(r(0))))

        ' The values listing shows every saved preference with its group.
        Dim frmValues As DBStructure.frmClientPrefValuesListing = Open(Of DBStructure.frmClientPrefValuesListing)("mnuclientprefvalues_listing")
        Dim lstListed As List(Of String) = Grid(frmValues, "dgListing").Cast(Of DataRowView).Select(Function(r) r("FieldName").ToString & ":" & r("GroupNameCode").ToString & ":" & r("Description").ToString).ToList
        Assert.Contains("MAX_PRICE_LEVEL:PRICE_LEVEL:Maximum number of price levels", lstListed)
        Assert.Contains("ROUND_DIGITS:ROUNDING:Rounding digits", lstListed)
    End Sub

    <Fact>
    Public Sub SmallDialogs_RefuseBadInput_AndHandBackWhatWasEntered()
        Dim frmValue As DBStructure.frmGetValue = Open(Of DBStructure.frmGetValue)("mnugetvalue", Sub(frm)
                                                                                                      frm.StandardLabel = "Quantity"
                                                                                                      frm.StandardNumeric = True
                                                                                                  End Sub)
        Ctl(Of Control)(frmValue, "txtStandard").Text = "abc"
        Assert.Contains("Quantity must be a number.", Click(frmValue, "btnSave"))
        Ctl(Of Control)(frmValue, "txtStandard").Text = "007"
        Click(frmValue, "btnSave")
        Assert.Equal("7", frmValue.StandardValue)
        Assert.False(frmValue.CancelPressed)

        Dim frmNumber As DBStructure.frmNumberSelection = Open(Of DBStructure.frmNumberSelection)("mnunumberselection", Sub(frm) frm.MaximumNumber = 10)
        Ctl(Of Control)(frmNumber, "txtNumber").Text = "11"
        Assert.Contains("The number is outside the allowed range.", Click(frmNumber, "btnSave"))
        Ctl(Of Control)(frmNumber, "txtNumber").Text = "4"
        Click(frmNumber, "btnSave")
        Assert.True(frmNumber.Successful)
        Assert.Equal(4, frmNumber.EnteredNumber)

        Dim frmText As DBStructure.frmTextSelection = Open(Of DBStructure.frmTextSelection)("mnutextselection", Sub(frm) frm.SelectionText = "Reference")
        Ctl(Of Control)(frmText, "txtText").Text = "REF-1"
        Click(frmText, "btnSave")
        Assert.True(frmText.Successful)
        Assert.Equal("REF-1", frmText.EnteredText)

        Dim frmQuestion As DBStructure.frmQuestionBox = Open(Of DBStructure.frmQuestionBox)("mnuquestionbox", Sub(frm)
                                                                                                             frm.LoadMessage("Which one?")
                                                                                                             frm.LoadButtons(True, 10, {"First", "Second"})
                                                                                                         End Sub)
        Assert.Equal("Which one?", Ctl(Of Control)(frmQuestion, "lblMessage").Text)
        Click(frmQuestion, "btnResponse_2")
        Assert.Equal(2, frmQuestion.ButtonResponse)
    End Sub

    <Fact>
    Public Sub ProductPriceLevels_ListsTheSaleableUnits_SavesTheirPrices_AndListsThemAgain()
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [PriceLevel] ([Code], [Description], [DiscountLevel]) VALUES ('RETAIL', 'Retail', 1)"))
        Dim lUnitID As Long = Exec("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('UNIT_OF_MEASURE', 'EA', 'Each')")
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Product] ([PrincipalID], [Code], [LongDescription], [Sales_UOMID]) VALUES (@Principal, 'PROD1', 'First product', @Unit)",
                                                        New Hashtable From {{"@Unit", lUnitID}, {"@Principal", CLng(e_IMS_PrincipalID.IMS_PrincipalID)}}))
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty], [Saleable]) SELECT [ID], @Unit, 1, 1 FROM [Product]", New Hashtable From {{"@Unit", lUnitID}}))
        Dim sLevelID As String = Rows("SELECT [ID] FROM [PriceLevel]")(0)(0).ToString

        Dim frmLevels As DBStructure.frmProductPriceLevels = Open(Of DBStructure.frmProductPriceLevels)("mnuproductpricelevels_entry")
        Click(frmLevels, "btnListProducts")
        Dim dtvPrices As DataView = Grid(frmLevels, "grdPriceLevel")
        Assert.Equal("PROD1", dtvPrices.Cast(Of DataRowView).Single()("ProductCode").ToString)
        dtvPrices(0)(sLevelID) = 9.95D
        Assert.True(ClickAnswering(frmLevels, "btnSave", "Yes"))
        Assert.Equal(9.95, CDbl(Rows("SELECT [Price] FROM [ProductPriceLevel]")(0)(0)), 4)

        Dim frmAgain As DBStructure.frmProductPriceLevels = Open(Of DBStructure.frmProductPriceLevels)("mnuproductpricelevels_entry")
        Click(frmAgain, "btnListProducts")
        Assert.Equal(9.95, CDbl(Grid(frmAgain, "grdPriceLevel")(0)(sLevelID)), 4)

        ' The listing of one product's unit shows its price at each level.
        Dim frmListing As DBStructure.frmProductPriceLevelsListing = Open(Of DBStructure.frmProductPriceLevelsListing)("mnuproductpricelevels_listing", Sub(frm)
                                                                                                                                                   frm.ProductID = CLng(Rows("SELECT [ID] FROM [Product]")(0)(0))
                                                                                                                                                   frm.UOMID = lUnitID
                                                                                                                                                   frm.EffectiveDate = Now
                                                                                                                                               End Sub)
        Assert.Equal({"RETAIL:9.95"}, Grid(frmListing, "dgListing").Cast(Of DataRowView).Select(Function(r) r("Code").ToString & ":" & CDbl(r("Price")).ToString))
    End Sub

    <Fact>
    Public Sub PricingListing_ListsTheUsedCodes_TheirKeys_DatesAndQuantityBreaks()
        Dim lCustomerID As Long
        Dim lCodeID As Long = AddCustomerPricingCode(lCustomerID)
        Dim htbKeys As New Hashtable From {{"@Code", lCodeID}, {"@Customer", lCustomerID}, {"@Table", CLng(Rows("SELECT [ID] FROM [Param] WHERE [Param] = 'PRICING_TABLE'")(0)(0))}, {"@Type", CInt(enumPricingType.TMS_Pricing)}, {"@Date", Today.AddDays(-1)}}
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [PricingHeader] ([PricingCodeID], [PricingTableTypeID_1], [PricingTableID_1], [PricingTypeID]) VALUES (@Code, @Table, @Customer, @Type)", htbKeys))
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [PricingEffectiveDate] ([PricingHeaderID], [EffectiveDate], [FixedValue]) SELECT [ID], @Date, 12.5 FROM [PricingHeader]", htbKeys))
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [PricingQuantityBreak] ([PricingEffectiveDateID], [QtyFrom], [QtyTo], [ValuePerUnit]) SELECT [ID], 1, 10, 3 FROM [PricingEffectiveDate]"))
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [PricingQuantityBreak] ([PricingEffectiveDateID], [QtyFrom], [QtyTo], [ValuePerUnit]) SELECT [ID], 10, 0, 2.5 FROM [PricingEffectiveDate]"))

        Dim frmListing As DBStructure.frmPricing_Listing = Open(Of DBStructure.frmPricing_Listing)("mnupricing_listing")
        Dim fnShown = Function(sGrid As String) String.Join(";", Grid(frmListing, sGrid).Cast(Of DataRowView).Select(Function(r) String.Join(",", r.Row.ItemArray.Select(Function(o) o.ToString))))
        Assert.Contains("CUSTRATE", fnShown("grdPricingCode"))
        Assert.Contains("CUST1", fnShown("grdTables"))
        Assert.Contains("12.5", fnShown("grdEffectiveDate"))
        Assert.Equal(2, Grid(frmListing, "grdQtyBreak").Count)
    End Sub

End Class
