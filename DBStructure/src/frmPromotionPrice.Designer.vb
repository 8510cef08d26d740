Partial Class frmPromotionPrice
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblWarehouse = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtWarehouse = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnBrowseWarehouse = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.txtCustomerGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnBrowseCustomerGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.txtCustomer = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnBrowseCustomer = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.rdoCustomerGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.rdoCustomer = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.dtpEndDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit()
        Me.lblEndDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.dtpEffectiveDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit()
        Me.lblEffectiveDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblDescription = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtDescription = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.rdoProduct = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.btnBrowseProductGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.rdoProductGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.btnBrowseProduct = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.txtProductGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.txtProduct = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnBrowseSalesUOM = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblSalesUOM = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtSalesUOM = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.txtSalesQty = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.lblSalesQty = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblRepeatsPerSale = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtRepeatLimit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.pnlSupplyAltDiscountPer = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.rdoSupplyAltPercentage = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.rdoSupplyAltAmount = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.Panel1 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.rdoDiscountPerUOM = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.rdoPricePerUOM = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.txtCreditClaim = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.grpAltProducts = New LANTAVIA_DX_Controls.LANTAVIA_DX_Groupbox()
        Me.grdDiscountProducts = New LANTAVIAGrid.XtraDBGrid()
        Me.gdvDiscountProducts = New LANTAVIAGrid.XtraDBGridView()
        Me.txtSupplier = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnBrowseSupplier = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblSupplyAltAmount = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblSupplyAltPerc = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblDollar = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnViewCreditClaim = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.pnlAltProductSelection = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.rdoSupplyAltProductStyle = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.txtSupplyAltProductStyle = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnSupplyAltProductStyle = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.rdoMultiSupply = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.rdoSupplyAltProduct = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.rdoSupplyAltProdGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.btnBrowseSupplyAltProdGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.txtSupplyAltProduct = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnSupplyAltProduct = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.txtSupplyAltProdGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.txtSupplyAltQty = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.chkSupplierInitiated = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.txtDiscountPer = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.txtSupplyAltPrice = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.txtDiscount = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.lblCreditClaim = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtFreeQty = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.lblLeastvalue = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblSupplier = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.rdoSupplyAlt = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.btnBrowseSupplyAltUOM = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblSupplyAltUOM = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.rdoDiscount = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.txtSupplyAltUOM = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.lblFreeQty = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblSupplyAltQty = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.rdoSupplyFree = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.pnlExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.btnClear = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.chkActive = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.lblLastUpdatedDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblLastUpdated = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnSave = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.pnlProductSelection = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.rdoMultiple = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.rdoProductStyle = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.txtProductStyle = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnBrowseProductStyle = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.pnlCustomerSelection = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.rdoMultiCustomer = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.chkLimitRepeats = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.grpProducts = New LANTAVIA_DX_Controls.LANTAVIA_DX_Groupbox()
        Me.grdProducts = New LANTAVIAGrid.XtraDBGrid()
        Me.gdvProducts = New LANTAVIAGrid.XtraDBGridView()
        Me.grpCustExclusions = New LANTAVIA_DX_Controls.LANTAVIA_DX_Groupbox()
        Me.grdCustExclusions = New LANTAVIAGrid.XtraDBGrid()
        Me.gdvCustExclusions = New LANTAVIAGrid.XtraDBGridView()
        Me.chkRestrictWarehouse = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.txtCode = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnBrowseCode = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblCode = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtEndDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.txtEffectiveDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.pnlCreditorSelection = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.rdoCreditor = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.rdoCreditorGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.btnBrowseCreditorGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.txtCreditor = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnBrowseCreditor = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.txtCreditorGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.grpCustomers = New LANTAVIA_DX_Controls.LANTAVIA_DX_Groupbox()
        Me.grdCustomers = New LANTAVIAGrid.XtraDBGrid()
        Me.gdvCustomers = New LANTAVIAGrid.XtraDBGridView()
        Me.rdoAllProducts = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.rdoAnyProducts = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.tabDetails = New LANTAVIA_DX_Controls.LANTAVIA_DX_Tab()
        Me.tabQualifying = New LANTAVIA_DX_Controls.LANTAVIA_DX_TabPage()
        Me.tabDiscount = New LANTAVIA_DX_Controls.LANTAVIA_DX_TabPage()
        Me.lblPercentage = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.pnlDiscountPer = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.rdoPercentage = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.rdoAmount = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        CType(Me.txtWarehouse.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtCustomerGroup.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtCustomer.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoCustomerGroup.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoCustomer.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtpEndDate.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtpEndDate.Properties.CalendarTimeProperties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtpEffectiveDate.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtpEffectiveDate.Properties.CalendarTimeProperties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtDescription.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoProduct.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoProductGroup.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtProductGroup.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtProduct.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSalesUOM.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSalesQty.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtRepeatLimit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pnlSupplyAltDiscountPer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSupplyAltDiscountPer.SuspendLayout()
        CType(Me.rdoSupplyAltPercentage.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoSupplyAltAmount.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Panel1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.rdoDiscountPerUOM.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoPricePerUOM.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtCreditClaim.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grpAltProducts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpAltProducts.SuspendLayout()
        CType(Me.grdDiscountProducts, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvDiscountProducts, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSupplier.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pnlAltProductSelection, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlAltProductSelection.SuspendLayout()
        CType(Me.rdoSupplyAltProductStyle.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSupplyAltProductStyle.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoMultiSupply.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoSupplyAltProduct.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoSupplyAltProdGroup.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSupplyAltProduct.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSupplyAltProdGroup.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSupplyAltQty.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkSupplierInitiated.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtDiscountPer.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSupplyAltPrice.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtDiscount.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtFreeQty.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoSupplyAlt.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoDiscount.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSupplyAltUOM.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoSupplyFree.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pnlExit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlExit.SuspendLayout()
        CType(Me.chkActive.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pnlProductSelection, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlProductSelection.SuspendLayout()
        CType(Me.rdoMultiple.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoProductStyle.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtProductStyle.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pnlCustomerSelection, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlCustomerSelection.SuspendLayout()
        CType(Me.rdoMultiCustomer.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkLimitRepeats.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grpProducts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpProducts.SuspendLayout()
        CType(Me.grdProducts, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvProducts, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grpCustExclusions, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpCustExclusions.SuspendLayout()
        CType(Me.grdCustExclusions, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvCustExclusions, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRestrictWarehouse.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtCode.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtEndDate.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtEffectiveDate.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pnlCreditorSelection, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlCreditorSelection.SuspendLayout()
        CType(Me.rdoCreditor.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoCreditorGroup.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtCreditor.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtCreditorGroup.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grpCustomers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpCustomers.SuspendLayout()
        CType(Me.grdCustomers, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvCustomers, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoAllProducts.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoAnyProducts.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tabDetails, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabDetails.SuspendLayout()
        Me.tabQualifying.SuspendLayout()
        Me.tabDiscount.SuspendLayout()
        CType(Me.pnlDiscountPer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlDiscountPer.SuspendLayout()
        CType(Me.rdoPercentage.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoAmount.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblWarehouse
        '
        Me.lblWarehouse.Appearance.Options.UseTextOptions = True
        Me.lblWarehouse.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblWarehouse.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblWarehouse.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblWarehouse.Image = Nothing
        Me.lblWarehouse.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblWarehouse.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblWarehouse.Location = New System.Drawing.Point(17, 325)
        Me.lblWarehouse.Name = "lblWarehouse"
        Me.lblWarehouse.Size = New System.Drawing.Size(100, 20)
        Me.lblWarehouse.TabIndex = 24
        Me.lblWarehouse.Text = "Warehouse"
        Me.lblWarehouse.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtWarehouse
        '
        Me.txtWarehouse.AlwaysExactMatch = False
        Me.txtWarehouse.BrowseButton = Me.btnBrowseWarehouse
        Me.txtWarehouse.BrowseButtonExist = True
        Me.txtWarehouse.Code = ""
        Me.txtWarehouse.Description = ""
        Me.txtWarehouse.DetailsObject = Nothing
        Me.txtWarehouse.DisableMoveToNextField = False
        Me.txtWarehouse.DoNotBrowseEmpty = False
        Me.txtWarehouse.EditValue = ""
        Me.txtWarehouse.HideSelection = True
        Me.txtWarehouse.ID = CType(0, Long)
        Me.txtWarehouse.ImageBrowseButton = Nothing
        Me.txtWarehouse.Location = New System.Drawing.Point(123, 325)
        Me.txtWarehouse.MaxLength = 0
        Me.txtWarehouse.MenuName = "mnuWarehouse_Listbox"
        Me.txtWarehouse.MinLength = 0
        Me.txtWarehouse.Mode = LANTAVIA_DX_Controls.DisplayMode.Browse
        Me.txtWarehouse.Name = "txtWarehouse"
        Me.txtWarehouse.NumericValue = 0.0R
        Me.txtWarehouse.ParamName = ""
        Me.txtWarehouse.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtWarehouse.Properties.Appearance.BackColor = System.Drawing.Color.LightYellow
        Me.txtWarehouse.Properties.Appearance.Options.UseBackColor = True
        Me.txtWarehouse.Properties.Appearance.Options.UseTextOptions = True
        Me.txtWarehouse.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtWarehouse.Properties.ReadOnly = True
        Me.txtWarehouse.Required = False
        Me.txtWarehouse.SearchField1Value = ""
        Me.txtWarehouse.SearchField2Value = ""
        Me.txtWarehouse.ShortcutsEnabled = True
        Me.txtWarehouse.ShowButtonTooltip = False
        Me.txtWarehouse.Size = New System.Drawing.Size(139, 20)
        Me.txtWarehouse.SuppressLookup = False
        Me.txtWarehouse.TabIndex = 25
        Me.txtWarehouse.TabStop = False
        Me.txtWarehouse.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'btnBrowseWarehouse
        '
        Me.btnBrowseWarehouse.Appearance.Options.UseTextOptions = True
        Me.btnBrowseWarehouse.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnBrowseWarehouse.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnBrowseWarehouse.Enabled = False
        Me.btnBrowseWarehouse.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseWarehouse.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnBrowseWarehouse.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.TopCenter
        Me.btnBrowseWarehouse.Location = New System.Drawing.Point(268, 325)
        Me.btnBrowseWarehouse.Name = "btnBrowseWarehouse"
        Me.btnBrowseWarehouse.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseWarehouse.TabIndex = 26
        Me.btnBrowseWarehouse.Text = "..."
        Me.btnBrowseWarehouse.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowseWarehouse.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnBrowseWarehouse.UseVisualStyleBackColor = True
        '
        'txtCustomerGroup
        '
        Me.txtCustomerGroup.AlwaysExactMatch = False
        Me.txtCustomerGroup.BrowseButton = Me.btnBrowseCustomerGroup
        Me.txtCustomerGroup.BrowseButtonExist = True
        Me.txtCustomerGroup.Code = ""
        Me.txtCustomerGroup.Description = ""
        Me.txtCustomerGroup.DetailsObject = Nothing
        Me.txtCustomerGroup.DisableMoveToNextField = False
        Me.txtCustomerGroup.DoNotBrowseEmpty = False
        Me.txtCustomerGroup.EditValue = ""
        Me.txtCustomerGroup.HideSelection = True
        Me.txtCustomerGroup.ID = CType(0, Long)
        Me.txtCustomerGroup.ImageBrowseButton = Nothing
        Me.txtCustomerGroup.Location = New System.Drawing.Point(121, 3)
        Me.txtCustomerGroup.MaxLength = 0
        Me.txtCustomerGroup.MenuName = ""
        Me.txtCustomerGroup.MinLength = 0
        Me.txtCustomerGroup.Mode = LANTAVIA_DX_Controls.DisplayMode.Browse
        Me.txtCustomerGroup.Name = "txtCustomerGroup"
        Me.txtCustomerGroup.NumericValue = 0.0R
        Me.txtCustomerGroup.ParamName = "CUSTOMER_GROUP"
        Me.txtCustomerGroup.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtCustomerGroup.Properties.Appearance.BackColor = System.Drawing.Color.LightYellow
        Me.txtCustomerGroup.Properties.Appearance.Options.UseBackColor = True
        Me.txtCustomerGroup.Properties.Appearance.Options.UseTextOptions = True
        Me.txtCustomerGroup.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtCustomerGroup.Properties.ReadOnly = True
        Me.txtCustomerGroup.Required = False
        Me.txtCustomerGroup.SearchField1Value = ""
        Me.txtCustomerGroup.SearchField2Value = ""
        Me.txtCustomerGroup.ShortcutsEnabled = True
        Me.txtCustomerGroup.ShowButtonTooltip = False
        Me.txtCustomerGroup.Size = New System.Drawing.Size(219, 20)
        Me.txtCustomerGroup.SuppressLookup = False
        Me.txtCustomerGroup.TabIndex = 3
        Me.txtCustomerGroup.TabStop = False
        Me.txtCustomerGroup.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'btnBrowseCustomerGroup
        '
        Me.btnBrowseCustomerGroup.Appearance.Options.UseTextOptions = True
        Me.btnBrowseCustomerGroup.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnBrowseCustomerGroup.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnBrowseCustomerGroup.Enabled = False
        Me.btnBrowseCustomerGroup.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseCustomerGroup.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnBrowseCustomerGroup.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.TopCenter
        Me.btnBrowseCustomerGroup.Location = New System.Drawing.Point(346, 3)
        Me.btnBrowseCustomerGroup.Name = "btnBrowseCustomerGroup"
        Me.btnBrowseCustomerGroup.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseCustomerGroup.TabIndex = 4
        Me.btnBrowseCustomerGroup.Text = "..."
        Me.btnBrowseCustomerGroup.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowseCustomerGroup.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnBrowseCustomerGroup.UseVisualStyleBackColor = True
        '
        'txtCustomer
        '
        Me.txtCustomer.AlwaysExactMatch = False
        Me.txtCustomer.BrowseButton = Me.btnBrowseCustomer
        Me.txtCustomer.BrowseButtonExist = True
        Me.txtCustomer.Code = ""
        Me.txtCustomer.Description = ""
        Me.txtCustomer.DetailsObject = Nothing
        Me.txtCustomer.DisableMoveToNextField = False
        Me.txtCustomer.DoNotBrowseEmpty = False
        Me.txtCustomer.EditValue = ""
        Me.txtCustomer.HideSelection = True
        Me.txtCustomer.ID = CType(0, Long)
        Me.txtCustomer.ImageBrowseButton = Nothing
        Me.txtCustomer.Location = New System.Drawing.Point(121, 28)
        Me.txtCustomer.MaxLength = 0
        Me.txtCustomer.MenuName = "mnuDebtor_Listbox"
        Me.txtCustomer.MinLength = 0
        Me.txtCustomer.Mode = LANTAVIA_DX_Controls.DisplayMode.Browse
        Me.txtCustomer.Name = "txtCustomer"
        Me.txtCustomer.NumericValue = 0.0R
        Me.txtCustomer.ParamName = ""
        Me.txtCustomer.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtCustomer.Properties.Appearance.Options.UseTextOptions = True
        Me.txtCustomer.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtCustomer.Required = False
        Me.txtCustomer.SearchField1Value = ""
        Me.txtCustomer.SearchField2Value = ""
        Me.txtCustomer.ShortcutsEnabled = True
        Me.txtCustomer.ShowButtonTooltip = False
        Me.txtCustomer.Size = New System.Drawing.Size(219, 20)
        Me.txtCustomer.SuppressLookup = False
        Me.txtCustomer.TabIndex = 5
        Me.txtCustomer.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'btnBrowseCustomer
        '
        Me.btnBrowseCustomer.Appearance.Options.UseTextOptions = True
        Me.btnBrowseCustomer.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnBrowseCustomer.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnBrowseCustomer.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseCustomer.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnBrowseCustomer.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.TopCenter
        Me.btnBrowseCustomer.Location = New System.Drawing.Point(346, 28)
        Me.btnBrowseCustomer.Name = "btnBrowseCustomer"
        Me.btnBrowseCustomer.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseCustomer.TabIndex = 6
        Me.btnBrowseCustomer.Text = "..."
        Me.btnBrowseCustomer.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowseCustomer.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnBrowseCustomer.UseVisualStyleBackColor = True
        '
        'rdoCustomerGroup
        '
        Me.rdoCustomerGroup.AutoCheck = True
        Me.rdoCustomerGroup.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoCustomerGroup.Image = Nothing
        Me.rdoCustomerGroup.Location = New System.Drawing.Point(7, 3)
        Me.rdoCustomerGroup.Name = "rdoCustomerGroup"
        Me.rdoCustomerGroup.Properties.Appearance.Options.UseTextOptions = True
        Me.rdoCustomerGroup.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.rdoCustomerGroup.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoCustomerGroup.Properties.Caption = "Customer Group"
        Me.rdoCustomerGroup.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.SvgRadioButton1
        Me.rdoCustomerGroup.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoCustomerGroup.Size = New System.Drawing.Size(108, 20)
        Me.rdoCustomerGroup.TabIndex = 0
        Me.rdoCustomerGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'rdoCustomer
        '
        Me.rdoCustomer.AutoCheck = True
        Me.rdoCustomer.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoCustomer.EditValue = True
        Me.rdoCustomer.Image = Nothing
        Me.rdoCustomer.Location = New System.Drawing.Point(7, 28)
        Me.rdoCustomer.Name = "rdoCustomer"
        Me.rdoCustomer.Properties.Appearance.Options.UseTextOptions = True
        Me.rdoCustomer.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.rdoCustomer.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoCustomer.Properties.Caption = "Customer"
        Me.rdoCustomer.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.SvgRadioButton1
        Me.rdoCustomer.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoCustomer.Size = New System.Drawing.Size(108, 20)
        Me.rdoCustomer.TabIndex = 1
        Me.rdoCustomer.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'dtpEndDate
        '
        Me.dtpEndDate.CustomFormat = "d"
        Me.dtpEndDate.EditValue = Now
        Me.dtpEndDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEndDate.Location = New System.Drawing.Point(123, 84)
        Me.dtpEndDate.MaxDate = New Date(9999, 12, 31, 23, 59, 59, 999)
        Me.dtpEndDate.Name = "dtpEndDate"
        Me.dtpEndDate.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.dtpEndDate.Properties.CalendarTimeProperties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.dtpEndDate.Properties.Mask.UseMaskAsDisplayFormat = True
        Me.dtpEndDate.Properties.MaskSettings.Set("mask", "ddd dd/MM/yyyy")
        Me.dtpEndDate.Properties.MaxDate = New Date(9999, 12, 31, 23, 59, 59, 999)
        Me.dtpEndDate.Size = New System.Drawing.Size(124, 20)
        Me.dtpEndDate.TabIndex = 9
        Me.dtpEndDate.Tag = "DATE_Medium"
        '
        'lblEndDate
        '
        Me.lblEndDate.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEndDate.Appearance.Options.UseFont = True
        Me.lblEndDate.Appearance.Options.UseTextOptions = True
        Me.lblEndDate.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblEndDate.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblEndDate.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblEndDate.Image = Nothing
        Me.lblEndDate.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblEndDate.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblEndDate.Location = New System.Drawing.Point(5, 84)
        Me.lblEndDate.Name = "lblEndDate"
        Me.lblEndDate.Size = New System.Drawing.Size(108, 20)
        Me.lblEndDate.TabIndex = 8
        Me.lblEndDate.Text = "End Date"
        Me.lblEndDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'dtpEffectiveDate
        '
        Me.dtpEffectiveDate.CustomFormat = "d"
        Me.dtpEffectiveDate.EditValue = Now
        Me.dtpEffectiveDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEffectiveDate.Location = New System.Drawing.Point(123, 59)
        Me.dtpEffectiveDate.MaxDate = New Date(9999, 12, 31, 23, 59, 59, 999)
        Me.dtpEffectiveDate.Name = "dtpEffectiveDate"
        Me.dtpEffectiveDate.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.dtpEffectiveDate.Properties.CalendarTimeProperties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.dtpEffectiveDate.Properties.Mask.UseMaskAsDisplayFormat = True
        Me.dtpEffectiveDate.Properties.MaskSettings.Set("mask", "ddd dd/MM/yyyy")
        Me.dtpEffectiveDate.Properties.MaxDate = New Date(9999, 12, 31, 23, 59, 59, 999)
        Me.dtpEffectiveDate.Size = New System.Drawing.Size(124, 20)
        Me.dtpEffectiveDate.TabIndex = 6
        Me.dtpEffectiveDate.Tag = "DATE_Medium"
        '
        'lblEffectiveDate
        '
        Me.lblEffectiveDate.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEffectiveDate.Appearance.Options.UseFont = True
        Me.lblEffectiveDate.Appearance.Options.UseTextOptions = True
        Me.lblEffectiveDate.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblEffectiveDate.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblEffectiveDate.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblEffectiveDate.Image = Nothing
        Me.lblEffectiveDate.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblEffectiveDate.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblEffectiveDate.Location = New System.Drawing.Point(5, 59)
        Me.lblEffectiveDate.Name = "lblEffectiveDate"
        Me.lblEffectiveDate.Size = New System.Drawing.Size(108, 20)
        Me.lblEffectiveDate.TabIndex = 5
        Me.lblEffectiveDate.Text = "Effective Date"
        Me.lblEffectiveDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblDescription
        '
        Me.lblDescription.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDescription.Appearance.Options.UseFont = True
        Me.lblDescription.Appearance.Options.UseTextOptions = True
        Me.lblDescription.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblDescription.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblDescription.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblDescription.Image = Nothing
        Me.lblDescription.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblDescription.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblDescription.Location = New System.Drawing.Point(5, 34)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(108, 20)
        Me.lblDescription.TabIndex = 3
        Me.lblDescription.Text = "Description"
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtDescription
        '
        Me.txtDescription.DisableMoveToNextField = False
        Me.txtDescription.HideSelection = True
        Me.txtDescription.Location = New System.Drawing.Point(123, 34)
        Me.txtDescription.MaxLength = 0
        Me.txtDescription.MinLength = 0
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtDescription.Properties.Appearance.Options.UseTextOptions = True
        Me.txtDescription.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtDescription.Required = False
        Me.txtDescription.ShortcutsEnabled = True
        Me.txtDescription.Size = New System.Drawing.Size(290, 20)
        Me.txtDescription.TabIndex = 4
        Me.txtDescription.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'rdoProduct
        '
        Me.rdoProduct.AutoCheck = True
        Me.rdoProduct.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoProduct.EditValue = True
        Me.rdoProduct.Image = Nothing
        Me.rdoProduct.Location = New System.Drawing.Point(6, 28)
        Me.rdoProduct.Name = "rdoProduct"
        Me.rdoProduct.Properties.Appearance.Options.UseTextOptions = True
        Me.rdoProduct.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.rdoProduct.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoProduct.Properties.Caption = "Product"
        Me.rdoProduct.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.SvgRadioButton1
        Me.rdoProduct.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoProduct.Size = New System.Drawing.Size(105, 20)
        Me.rdoProduct.TabIndex = 4
        Me.rdoProduct.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseProductGroup
        '
        Me.btnBrowseProductGroup.Appearance.Options.UseTextOptions = True
        Me.btnBrowseProductGroup.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnBrowseProductGroup.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnBrowseProductGroup.Enabled = False
        Me.btnBrowseProductGroup.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseProductGroup.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnBrowseProductGroup.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.TopCenter
        Me.btnBrowseProductGroup.Location = New System.Drawing.Point(346, 3)
        Me.btnBrowseProductGroup.Name = "btnBrowseProductGroup"
        Me.btnBrowseProductGroup.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseProductGroup.TabIndex = 2
        Me.btnBrowseProductGroup.Text = "..."
        Me.btnBrowseProductGroup.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowseProductGroup.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnBrowseProductGroup.UseVisualStyleBackColor = True
        '
        'rdoProductGroup
        '
        Me.rdoProductGroup.AutoCheck = True
        Me.rdoProductGroup.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoProductGroup.Image = Nothing
        Me.rdoProductGroup.Location = New System.Drawing.Point(6, 3)
        Me.rdoProductGroup.Name = "rdoProductGroup"
        Me.rdoProductGroup.Properties.Appearance.Options.UseTextOptions = True
        Me.rdoProductGroup.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.rdoProductGroup.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoProductGroup.Properties.Caption = "Product Group"
        Me.rdoProductGroup.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.SvgRadioButton1
        Me.rdoProductGroup.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoProductGroup.Size = New System.Drawing.Size(105, 20)
        Me.rdoProductGroup.TabIndex = 0
        Me.rdoProductGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseProduct
        '
        Me.btnBrowseProduct.Appearance.Options.UseTextOptions = True
        Me.btnBrowseProduct.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnBrowseProduct.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnBrowseProduct.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseProduct.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnBrowseProduct.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.TopCenter
        Me.btnBrowseProduct.Location = New System.Drawing.Point(346, 28)
        Me.btnBrowseProduct.Name = "btnBrowseProduct"
        Me.btnBrowseProduct.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseProduct.TabIndex = 6
        Me.btnBrowseProduct.Text = "..."
        Me.btnBrowseProduct.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowseProduct.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnBrowseProduct.UseVisualStyleBackColor = True
        '
        'txtProductGroup
        '
        Me.txtProductGroup.AlwaysExactMatch = False
        Me.txtProductGroup.BrowseButton = Me.btnBrowseProductGroup
        Me.txtProductGroup.BrowseButtonExist = True
        Me.txtProductGroup.Code = ""
        Me.txtProductGroup.Description = ""
        Me.txtProductGroup.DetailsObject = Nothing
        Me.txtProductGroup.DisableMoveToNextField = False
        Me.txtProductGroup.DoNotBrowseEmpty = False
        Me.txtProductGroup.EditValue = ""
        Me.txtProductGroup.HideSelection = True
        Me.txtProductGroup.ID = CType(0, Long)
        Me.txtProductGroup.ImageBrowseButton = Nothing
        Me.txtProductGroup.Location = New System.Drawing.Point(121, 3)
        Me.txtProductGroup.MaxLength = 0
        Me.txtProductGroup.MenuName = ""
        Me.txtProductGroup.MinLength = 0
        Me.txtProductGroup.Mode = LANTAVIA_DX_Controls.DisplayMode.Browse
        Me.txtProductGroup.Name = "txtProductGroup"
        Me.txtProductGroup.NumericValue = 0.0R
        Me.txtProductGroup.ParamName = "PRODUCT_GROUP"
        Me.txtProductGroup.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtProductGroup.Properties.Appearance.BackColor = System.Drawing.Color.LightYellow
        Me.txtProductGroup.Properties.Appearance.Options.UseBackColor = True
        Me.txtProductGroup.Properties.Appearance.Options.UseTextOptions = True
        Me.txtProductGroup.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtProductGroup.Properties.ReadOnly = True
        Me.txtProductGroup.Required = False
        Me.txtProductGroup.SearchField1Value = ""
        Me.txtProductGroup.SearchField2Value = ""
        Me.txtProductGroup.ShortcutsEnabled = True
        Me.txtProductGroup.ShowButtonTooltip = False
        Me.txtProductGroup.Size = New System.Drawing.Size(219, 20)
        Me.txtProductGroup.SuppressLookup = False
        Me.txtProductGroup.TabIndex = 1
        Me.txtProductGroup.TabStop = False
        Me.txtProductGroup.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'txtProduct
        '
        Me.txtProduct.AlwaysExactMatch = False
        Me.txtProduct.BrowseButton = Me.btnBrowseProduct
        Me.txtProduct.BrowseButtonExist = True
        Me.txtProduct.Code = ""
        Me.txtProduct.Description = ""
        Me.txtProduct.DetailsObject = Nothing
        Me.txtProduct.DisableMoveToNextField = False
        Me.txtProduct.DoNotBrowseEmpty = False
        Me.txtProduct.EditValue = ""
        Me.txtProduct.HideSelection = True
        Me.txtProduct.ID = CType(0, Long)
        Me.txtProduct.ImageBrowseButton = Nothing
        Me.txtProduct.Location = New System.Drawing.Point(121, 28)
        Me.txtProduct.MaxLength = 0
        Me.txtProduct.MenuName = "mnuIMS_Product_Listbox"
        Me.txtProduct.MinLength = 0
        Me.txtProduct.Mode = LANTAVIA_DX_Controls.DisplayMode.Browse
        Me.txtProduct.Name = "txtProduct"
        Me.txtProduct.NumericValue = 0.0R
        Me.txtProduct.ParamName = ""
        Me.txtProduct.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        InitializeComponentPart2()
        InitializeComponentPart3()
        InitializeComponentPart4()
        InitializeComponentPart5()
    End Sub
End Class
