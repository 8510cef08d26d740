Partial Class frmProductPriceLevels
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProductPriceLevels))
        Dim DataGridCell1 As LANTAVIAGrid.DataGridCell = New LANTAVIAGrid.DataGridCell()
        Dim DataGridCell2 As LANTAVIAGrid.DataGridCell = New LANTAVIAGrid.DataGridCell()
        Me.btnSave = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.pnlExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.pnlLegendStyle = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.lblLegendStyle = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.chkActive = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.btnPrint = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnExport = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.frmProgress = New AdvancedTextBox.frmProgressBar()
        Me.chkSelectAll = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.chkUnselectAll = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.dtpEffectiveDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit()
        Me.lblEffectiveDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtProduct = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnBrowseProduct = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblProduct = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtProductGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnBrowseProdGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblProdGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnListProducts = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.picHandPointer = New LANTAVIA_DX_Controls.LANTAVIA_DX_Picturebox()
        Me.tmrHandPointer = New System.Windows.Forms.Timer(Me.components)
        Me.cmbRoundToNoOfDecimal = New LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox()
        Me.lblRoundResult = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.grbMethod = New LANTAVIA_DX_Controls.LANTAVIA_DX_Groupbox()
        Me.chkPriceByProductStyle = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.chkApplyGridPct = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.chkRounding = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.btnPreviewResult = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.txtAmount = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.rdoSetAmountTo = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.rdoDecreaseBy = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.rdoIncreaseBy = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.pnlType = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.rdoDollars = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.rdoPercents = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.grdPriceLevelSelect = New LANTAVIAGrid.XtraDBGrid()
        Me.gdvPriceLevelSelect = New LANTAVIAGrid.XtraDBGridView()
        Me.txtReportGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnBrowseReportGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblReportGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnBrowseUOM = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblUOM = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtUOM = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnBrowseProductStyle = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblProductStyle = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtProductStyle = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.pnlTop = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.splLeft = New LANTAVIA_DX_Controls.LANTAVIA_DX_Splitter()
        Me.splRight = New LANTAVIA_DX_Controls.LANTAVIA_DX_Splitter()
        Me.grdPriceLevel = New LANTAVIAGrid.XtraDBGrid()
        Me.gdvPriceLevel = New LANTAVIAGrid.XtraDBGridView()
        CType(Me.pnlExit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlExit.SuspendLayout()
        CType(Me.pnlLegendStyle, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkActive.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkSelectAll.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkUnselectAll.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtpEffectiveDate.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtpEffectiveDate.Properties.CalendarTimeProperties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtProduct.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtProductGroup.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picHandPointer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picHandPointer.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbRoundToNoOfDecimal.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grbMethod, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grbMethod.SuspendLayout()
        CType(Me.chkPriceByProductStyle.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkApplyGridPct.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRounding.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtAmount.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoSetAmountTo.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoDecreaseBy.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoIncreaseBy.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pnlType, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlType.SuspendLayout()
        CType(Me.rdoDollars.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rdoPercents.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdPriceLevelSelect, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvPriceLevelSelect, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtReportGroup.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtUOM.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtProductStyle.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pnlTop, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlTop.SuspendLayout()
        CType(Me.grdPriceLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvPriceLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Appearance.Options.UseFont = True
        Me.btnSave.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSave.Location = New System.Drawing.Point(774, 9)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(76, 25)
        Me.btnSave.TabIndex = 0
        Me.btnSave.Text = "&Save"
        Me.btnSave.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnSave.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'pnlExit
        '
        Me.pnlExit.Controls.Add(Me.pnlLegendStyle)
        Me.pnlExit.Controls.Add(Me.lblLegendStyle)
        Me.pnlExit.Controls.Add(Me.chkActive)
        Me.pnlExit.Controls.Add(Me.btnPrint)
        Me.pnlExit.Controls.Add(Me.btnExport)
        Me.pnlExit.Controls.Add(Me.btnExit)
        Me.pnlExit.Controls.Add(Me.btnSave)
        Me.pnlExit.Controls.Add(Me.frmProgress)
        Me.pnlExit.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlExit.Location = New System.Drawing.Point(0, 545)
        Me.pnlExit.Name = "pnlExit"
        Me.pnlExit.Size = New System.Drawing.Size(1099, 43)
        Me.pnlExit.TabIndex = 20
        '
        'pnlLegendStyle
        '
        Me.pnlLegendStyle.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlLegendStyle.Appearance.BackColor = System.Drawing.Color.Beige
        Me.pnlLegendStyle.Appearance.Options.UseBackColor = True
        Me.pnlLegendStyle.Location = New System.Drawing.Point(641, 10)
        Me.pnlLegendStyle.Name = "pnlLegendStyle"
        Me.pnlLegendStyle.Size = New System.Drawing.Size(22, 23)
        Me.pnlLegendStyle.TabIndex = 14
        Me.pnlLegendStyle.Visible = False
        '
        'lblLegendStyle
        '
        Me.lblLegendStyle.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLegendStyle.Appearance.Options.UseTextOptions = True
        Me.lblLegendStyle.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.lblLegendStyle.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblLegendStyle.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblLegendStyle.Image = Nothing
        Me.lblLegendStyle.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblLegendStyle.Location = New System.Drawing.Point(669, 10)
        Me.lblLegendStyle.Name = "lblLegendStyle"
        Me.lblLegendStyle.Size = New System.Drawing.Size(98, 23)
        Me.lblLegendStyle.TabIndex = 15
        Me.lblLegendStyle.Text = "Product Style"
        Me.lblLegendStyle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblLegendStyle.Visible = False
        '
        'chkActive
        '
        Me.chkActive.AutoCheck = True
        Me.chkActive.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkActive.EditValue = True
        Me.chkActive.Location = New System.Drawing.Point(5, 9)
        Me.chkActive.Name = "chkActive"
        Me.chkActive.Properties.Caption = "Active Only"
        Me.chkActive.Size = New System.Drawing.Size(91, 20)
        Me.chkActive.TabIndex = 10
        Me.chkActive.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnPrint
        '
        Me.btnPrint.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPrint.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPrint.Appearance.Options.UseFont = True
        Me.btnPrint.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPrint.Location = New System.Drawing.Point(938, 9)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(76, 25)
        Me.btnPrint.TabIndex = 2
        Me.btnPrint.Text = "&Print"
        Me.btnPrint.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnPrint.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'btnExport
        '
        Me.btnExport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExport.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExport.Appearance.Options.UseFont = True
        Me.btnExport.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnExport.Location = New System.Drawing.Point(856, 9)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(76, 25)
        Me.btnExport.TabIndex = 1
        Me.btnExport.Text = "&Export"
        Me.btnExport.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnExport.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Appearance.Options.UseFont = True
        Me.btnExit.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnExit.Location = New System.Drawing.Point(1020, 9)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 25)
        Me.btnExit.TabIndex = 3
        Me.btnExit.Text = "E&xit"
        Me.btnExit.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnExit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'frmProgress
        '
        Me.frmProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frmProgress.ClientSize = New System.Drawing.Size(535, 34)
        Me.frmProgress.ControlBox = False
        Me.frmProgress.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.frmProgress.LabelAlignment = AdvancedTextBox.EnumLabelAlignment.Left
        Me.frmProgress.LabelWidth = 60
        Me.frmProgress.Location = New System.Drawing.Point(97, 8)
        Me.frmProgress.MinimumSize = New System.Drawing.Size(105, 34)
        Me.frmProgress.Name = "frmProgress"
        Me.frmProgress.ProgressBarMaximum = 100
        Me.frmProgress.ProgressBarMinimum = 0
        Me.frmProgress.ProgressBarValue = 0
        Me.frmProgress.TabStop = False
        Me.frmProgress.Text = "frmProgressBar"
        Me.frmProgress.Visible = False
        '
        'chkSelectAll
        '
        Me.chkSelectAll.AutoCheck = True
        Me.chkSelectAll.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkSelectAll.Location = New System.Drawing.Point(388, 52)
        Me.chkSelectAll.Name = "chkSelectAll"
        Me.chkSelectAll.Properties.Caption = "Select All"
        Me.chkSelectAll.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkSelectAll.Size = New System.Drawing.Size(98, 20)
        Me.chkSelectAll.TabIndex = 8
        Me.chkSelectAll.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkUnselectAll
        '
        Me.chkUnselectAll.AutoCheck = True
        Me.chkUnselectAll.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkUnselectAll.Location = New System.Drawing.Point(388, 73)
        Me.chkUnselectAll.Name = "chkUnselectAll"
        Me.chkUnselectAll.Properties.Caption = "Unselect All"
        Me.chkUnselectAll.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkUnselectAll.Size = New System.Drawing.Size(98, 20)
        Me.chkUnselectAll.TabIndex = 9
        Me.chkUnselectAll.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'dtpEffectiveDate
        '
        Me.dtpEffectiveDate.Checked = False
        Me.dtpEffectiveDate.CustomFormat = "ddd, dd MMM yyyy"
        Me.dtpEffectiveDate.EditValue = Nothing
        Me.dtpEffectiveDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEffectiveDate.Location = New System.Drawing.Point(97, 125)
        Me.dtpEffectiveDate.MaxDate = New Date(9999, 12, 31, 23, 59, 59, 999)
        Me.dtpEffectiveDate.Name = "dtpEffectiveDate"
        Me.dtpEffectiveDate.Properties.CalendarTimeProperties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.dtpEffectiveDate.Properties.Mask.EditMask = "ddd, dd MMM yyyy"
        Me.dtpEffectiveDate.Properties.Mask.UseMaskAsDisplayFormat = True
        Me.dtpEffectiveDate.Size = New System.Drawing.Size(143, 20)
        Me.dtpEffectiveDate.TabIndex = 16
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
        Me.lblEffectiveDate.Location = New System.Drawing.Point(8, 125)
        Me.lblEffectiveDate.Name = "lblEffectiveDate"
        Me.lblEffectiveDate.Size = New System.Drawing.Size(81, 21)
        Me.lblEffectiveDate.TabIndex = 15
        Me.lblEffectiveDate.Text = "Effective Date"
        Me.lblEffectiveDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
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
        Me.txtProduct.Location = New System.Drawing.Point(97, 30)
        Me.txtProduct.MaxLength = 20
        Me.txtProduct.MenuName = "mnuIMS_Product_Listbox"
        Me.txtProduct.MinLength = 0
        Me.txtProduct.Mode = LANTAVIA_DX_Controls.DisplayMode.SelectMode
        Me.txtProduct.Name = "txtProduct"
        Me.txtProduct.NumericValue = CType(0, Double)
        Me.txtProduct.ParamName = ""
        Me.txtProduct.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtProduct.Properties.MaxLength = 20
        Me.txtProduct.Required = False
        Me.txtProduct.SearchField1Value = ""
        Me.txtProduct.SearchField2Value = ""
        Me.txtProduct.ShortcutsEnabled = True
        Me.txtProduct.ShowButtonTooltip = False
        Me.txtProduct.Size = New System.Drawing.Size(116, 20)
        Me.txtProduct.SuppressLookup = False
        Me.txtProduct.TabIndex = 4
        Me.txtProduct.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'btnBrowseProduct
        '
        Me.btnBrowseProduct.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseProduct.Location = New System.Drawing.Point(217, 30)
        Me.btnBrowseProduct.Name = "btnBrowseProduct"
        Me.btnBrowseProduct.Size = New System.Drawing.Size(24, 22)
        Me.btnBrowseProduct.TabIndex = 5
        Me.btnBrowseProduct.Text = "..."
        Me.btnBrowseProduct.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowseProduct.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'lblProduct
        '
        Me.lblProduct.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProduct.Appearance.Options.UseFont = True
        Me.lblProduct.Appearance.Options.UseTextOptions = True
        Me.lblProduct.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblProduct.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblProduct.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblProduct.Image = Nothing
        Me.lblProduct.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblProduct.Location = New System.Drawing.Point(8, 30)
        Me.lblProduct.Name = "lblProduct"
        Me.lblProduct.Size = New System.Drawing.Size(81, 22)
        Me.lblProduct.TabIndex = 3
        Me.lblProduct.Text = "Product"
        Me.lblProduct.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtProductGroup
        '
        Me.txtProductGroup.AlwaysExactMatch = False
        Me.txtProductGroup.BrowseButton = Me.btnBrowseProdGroup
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
        Me.txtProductGroup.Location = New System.Drawing.Point(97, 6)
        Me.txtProductGroup.MaxLength = 20
        Me.txtProductGroup.MenuName = ""
        Me.txtProductGroup.MinLength = 0
        Me.txtProductGroup.Mode = LANTAVIA_DX_Controls.DisplayMode.SelectMode
        Me.txtProductGroup.Name = "txtProductGroup"
        Me.txtProductGroup.NumericValue = CType(0, Double)
        Me.txtProductGroup.ParamName = "PRODUCT_GROUP"
        Me.txtProductGroup.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtProductGroup.Properties.MaxLength = 20
        Me.txtProductGroup.Required = False
        Me.txtProductGroup.SearchField1Value = ""
        Me.txtProductGroup.SearchField2Value = ""
        Me.txtProductGroup.ShortcutsEnabled = True
        Me.txtProductGroup.ShowButtonTooltip = False
        Me.txtProductGroup.Size = New System.Drawing.Size(116, 20)
        Me.txtProductGroup.SuppressLookup = False
        Me.txtProductGroup.TabIndex = 1
        Me.txtProductGroup.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'btnBrowseProdGroup
        '
        Me.btnBrowseProdGroup.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseProdGroup.Location = New System.Drawing.Point(217, 6)
        Me.btnBrowseProdGroup.Name = "btnBrowseProdGroup"
        Me.btnBrowseProdGroup.Size = New System.Drawing.Size(24, 22)
        Me.btnBrowseProdGroup.TabIndex = 2
        Me.btnBrowseProdGroup.Text = "..."
        Me.btnBrowseProdGroup.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowseProdGroup.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'lblProdGroup
        '
        Me.lblProdGroup.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProdGroup.Appearance.Options.UseFont = True
        Me.lblProdGroup.Appearance.Options.UseTextOptions = True
        Me.lblProdGroup.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblProdGroup.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblProdGroup.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblProdGroup.Image = Nothing
        Me.lblProdGroup.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblProdGroup.Location = New System.Drawing.Point(8, 6)
        Me.lblProdGroup.Name = "lblProdGroup"
        Me.lblProdGroup.Size = New System.Drawing.Size(81, 22)
        Me.lblProdGroup.TabIndex = 0
        Me.lblProdGroup.Text = "Product Group"
        Me.lblProdGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnListProducts
        '
        Me.btnListProducts.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnListProducts.Location = New System.Drawing.Point(97, 152)
        Me.btnListProducts.Name = "btnListProducts"
        Me.btnListProducts.Size = New System.Drawing.Size(97, 26)
        Me.btnListProducts.TabIndex = 17
        Me.btnListProducts.Text = "&List Products"
        Me.btnListProducts.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnListProducts.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'picHandPointer
        '
        Me.picHandPointer.EditValue = resources.GetObject("picHandPointer.EditValue")
        Me.picHandPointer.InitialImage = CType(resources.GetObject("picHandPointer.InitialImage"), System.Drawing.Image)
        Me.picHandPointer.Location = New System.Drawing.Point(202, 155)
        Me.picHandPointer.Name = "picHandPointer"
        Me.picHandPointer.Properties.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Stretch
        Me.picHandPointer.Size = New System.Drawing.Size(28, 17)
        Me.picHandPointer.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picHandPointer.TabIndex = 52
        Me.picHandPointer.Visible = False
        '
        'tmrHandPointer
        '
        Me.tmrHandPointer.Interval = 75
        '
        'cmbRoundToNoOfDecimal
        '
        Me.cmbRoundToNoOfDecimal.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRoundToNoOfDecimal.Location = New System.Drawing.Point(158, 127)
        Me.cmbRoundToNoOfDecimal.MaxDropDownItems = 7
        Me.cmbRoundToNoOfDecimal.MaxLength = 0
        Me.cmbRoundToNoOfDecimal.Name = "cmbRoundToNoOfDecimal"
        Me.cmbRoundToNoOfDecimal.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.cmbRoundToNoOfDecimal.Properties.DropDownRows = 7
        Me.cmbRoundToNoOfDecimal.Properties.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6"})
        Me.cmbRoundToNoOfDecimal.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.HideTextEditor
        Me.cmbRoundToNoOfDecimal.SelectedValue = Nothing
        Me.cmbRoundToNoOfDecimal.Size = New System.Drawing.Size(48, 20)
        Me.cmbRoundToNoOfDecimal.TabIndex = 6
        '
        'lblRoundResult
        '
        Me.lblRoundResult.Appearance.Options.UseTextOptions = True
        Me.lblRoundResult.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblRoundResult.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblRoundResult.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblRoundResult.Image = Nothing
        Me.lblRoundResult.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblRoundResult.Location = New System.Drawing.Point(3, 128)
        Me.lblRoundResult.Name = "lblRoundResult"
        Me.lblRoundResult.Size = New System.Drawing.Size(146, 21)
        Me.lblRoundResult.TabIndex = 5
        Me.lblRoundResult.Text = "Round results to precision"
        Me.lblRoundResult.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'grbMethod
        '
        Me.grbMethod.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grbMethod.Controls.Add(Me.chkPriceByProductStyle)
        Me.grbMethod.Controls.Add(Me.chkApplyGridPct)
        Me.grbMethod.Controls.Add(Me.chkRounding)
        Me.grbMethod.Controls.Add(Me.btnPreviewResult)
        Me.grbMethod.Controls.Add(Me.txtAmount)
        Me.grbMethod.Controls.Add(Me.rdoSetAmountTo)
        Me.grbMethod.Controls.Add(Me.rdoDecreaseBy)
        Me.grbMethod.Controls.Add(Me.rdoIncreaseBy)
        Me.grbMethod.Controls.Add(Me.pnlType)
        Me.grbMethod.Controls.Add(Me.cmbRoundToNoOfDecimal)
        Me.grbMethod.Controls.Add(Me.lblRoundResult)
        Me.grbMethod.Controls.Add(Me.chkSelectAll)
        Me.grbMethod.Controls.Add(Me.chkUnselectAll)
        Me.grbMethod.GroupStyle = DevExpress.Utils.GroupStyle.Light
        Me.grbMethod.Location = New System.Drawing.Point(252, 5)
        Me.grbMethod.Name = "grbMethod"
        Me.grbMethod.Size = New System.Drawing.Size(835, 161)
        Me.grbMethod.TabIndex = 18
        Me.grbMethod.Text = "Method"
        '
        'chkPriceByProductStyle
        '
        Me.chkPriceByProductStyle.AutoCheck = True
        Me.chkPriceByProductStyle.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkPriceByProductStyle.EditValue = True
        Me.chkPriceByProductStyle.Location = New System.Drawing.Point(331, 13)
        Me.chkPriceByProductStyle.Name = "chkPriceByProductStyle"
        Me.chkPriceByProductStyle.Properties.Caption = "Price by Product Style"
        Me.chkPriceByProductStyle.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkPriceByProductStyle.Size = New System.Drawing.Size(155, 20)
        Me.chkPriceByProductStyle.TabIndex = 12
        Me.chkPriceByProductStyle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkPriceByProductStyle.Visible = False
        '
        'chkApplyGridPct
        '
        Me.chkApplyGridPct.AutoCheck = True
        Me.chkApplyGridPct.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkApplyGridPct.Location = New System.Drawing.Point(331, 94)
        Me.chkApplyGridPct.Name = "chkApplyGridPct"
        Me.chkApplyGridPct.Properties.Caption = "Apply Percents From List"
        Me.chkApplyGridPct.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkApplyGridPct.Size = New System.Drawing.Size(155, 20)
        Me.chkApplyGridPct.TabIndex = 10
        Me.chkApplyGridPct.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkRounding
        '
        Me.chkRounding.AutoCheck = True
        Me.chkRounding.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRounding.Location = New System.Drawing.Point(214, 129)
        Me.chkRounding.Name = "chkRounding"
        Me.chkRounding.Properties.Caption = "Use Rounding"
        Me.chkRounding.Size = New System.Drawing.Size(98, 20)
        Me.chkRounding.TabIndex = 7
        Me.chkRounding.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnPreviewResult
        '
        Me.btnPreviewResult.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPreviewResult.Location = New System.Drawing.Point(367, 125)
        Me.btnPreviewResult.Name = "btnPreviewResult"
        Me.btnPreviewResult.Size = New System.Drawing.Size(104, 26)
        Me.btnPreviewResult.TabIndex = 11
        Me.btnPreviewResult.Text = "Fill &Price"
        Me.btnPreviewResult.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnPreviewResult.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'txtAmount
        '
        Me.txtAmount.DisableMoveToNextField = False
        Me.txtAmount.HideSelection = True
        Me.txtAmount.Location = New System.Drawing.Point(118, 70)
        Me.txtAmount.MaxLength = 20
        Me.txtAmount.MinLength = 0
        Me.txtAmount.Name = "txtAmount"
        Me.txtAmount.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtAmount.Properties.Appearance.Options.UseTextOptions = True
        Me.txtAmount.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.txtAmount.Properties.MaxLength = 20
        Me.txtAmount.Required = False
        Me.txtAmount.ShortcutsEnabled = True
        Me.txtAmount.Size = New System.Drawing.Size(86, 20)
        Me.txtAmount.TabIndex = 3
        Me.txtAmount.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'rdoSetAmountTo
        '
        Me.rdoSetAmountTo.AutoCheck = True
        Me.rdoSetAmountTo.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoSetAmountTo.Image = Nothing
        Me.rdoSetAmountTo.Location = New System.Drawing.Point(9, 72)
        Me.rdoSetAmountTo.Name = "rdoSetAmountTo"
        Me.rdoSetAmountTo.Properties.Caption = "Set amount to"
        Me.rdoSetAmountTo.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.SvgRadio1
        Me.rdoSetAmountTo.Size = New System.Drawing.Size(118, 20)
        Me.rdoSetAmountTo.TabIndex = 2
        Me.rdoSetAmountTo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'rdoDecreaseBy
        '
        Me.rdoDecreaseBy.AutoCheck = True
        Me.rdoDecreaseBy.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoDecreaseBy.Image = Nothing
        Me.rdoDecreaseBy.Location = New System.Drawing.Point(9, 48)
        Me.rdoDecreaseBy.Name = "rdoDecreaseBy"
        Me.rdoDecreaseBy.Properties.Caption = "Decrease by"
        Me.rdoDecreaseBy.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.SvgRadio1
        Me.rdoDecreaseBy.Size = New System.Drawing.Size(118, 20)
        Me.rdoDecreaseBy.TabIndex = 1
        Me.rdoDecreaseBy.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'rdoIncreaseBy
        '
        Me.rdoIncreaseBy.AutoCheck = True
        Me.rdoIncreaseBy.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoIncreaseBy.Image = Nothing
        Me.rdoIncreaseBy.Location = New System.Drawing.Point(9, 24)
        Me.rdoIncreaseBy.Name = "rdoIncreaseBy"
        Me.rdoIncreaseBy.Properties.Caption = "Increase by"
        Me.rdoIncreaseBy.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.SvgRadio1
        Me.rdoIncreaseBy.Size = New System.Drawing.Size(118, 20)
        Me.rdoIncreaseBy.TabIndex = 0
        Me.rdoIncreaseBy.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlType
        '
        Me.pnlType.Controls.Add(Me.rdoDollars)
        Me.pnlType.Controls.Add(Me.rdoPercents)
        Me.pnlType.Location = New System.Drawing.Point(213, 51)
        Me.pnlType.Name = "pnlType"
        Me.pnlType.Size = New System.Drawing.Size(101, 51)
        Me.pnlType.TabIndex = 4
        '
        'rdoDollars
        '
        Me.rdoDollars.AutoCheck = True
        Me.rdoDollars.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoDollars.Image = Nothing
        Me.rdoDollars.Location = New System.Drawing.Point(11, 5)
        Me.rdoDollars.Name = "rdoDollars"
        Me.rdoDollars.Properties.Caption = "Amount"
        Me.rdoDollars.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.SvgRadio1
        Me.rdoDollars.Size = New System.Drawing.Size(80, 20)
        Me.rdoDollars.TabIndex = 0
        Me.rdoDollars.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'rdoPercents
        '
        Me.rdoPercents.AutoCheck = True
        Me.rdoPercents.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoPercents.Image = Nothing
        Me.rdoPercents.Location = New System.Drawing.Point(11, 27)
        Me.rdoPercents.Name = "rdoPercents"
        Me.rdoPercents.Properties.Caption = "Percent"
        Me.rdoPercents.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.SvgRadio1
        Me.rdoPercents.Size = New System.Drawing.Size(80, 20)
        Me.rdoPercents.TabIndex = 1
        Me.rdoPercents.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'grdPriceLevelSelect
        '
        Me.grdPriceLevelSelect.AllowSorting = False
        Me.grdPriceLevelSelect.ColourCache = CType(resources.GetObject("grdPriceLevelSelect.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        DataGridCell1.ColumnNumber = 0
        DataGridCell1.RowNumber = -2147483648
        Me.grdPriceLevelSelect.CurrentCell = DataGridCell1
        Me.grdPriceLevelSelect.FieldCalculationObject = Nothing
        Me.grdPriceLevelSelect.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdPriceLevelSelect.GridColumnInfo = Nothing
        Me.grdPriceLevelSelect.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdPriceLevelSelect.Location = New System.Drawing.Point(748, 18)
        Me.grdPriceLevelSelect.MainView = Me.gdvPriceLevelSelect
        Me.grdPriceLevelSelect.Name = "grdPriceLevelSelect"
        Me.grdPriceLevelSelect.NextControl = Nothing
        Me.grdPriceLevelSelect.PreviousControl = Nothing
        Me.grdPriceLevelSelect.QueryObject = Nothing
        Me.grdPriceLevelSelect.ReadOnly = False
        Me.grdPriceLevelSelect.ShowTopRow = CType(0, Long)
        Me.grdPriceLevelSelect.Size = New System.Drawing.Size(314, 141)
        Me.grdPriceLevelSelect.TabIndex = 19
        Me.grdPriceLevelSelect.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvPriceLevelSelect})
        '
        'gdvPriceLevelSelect
        '
        Me.gdvPriceLevelSelect.AllowDetailRowResizing = True
        Me.gdvPriceLevelSelect.ColumnPanelRowHeight = 36
        Me.gdvPriceLevelSelect.DontAutoResizeGridConfig = False
        Me.gdvPriceLevelSelect.GridControl = Me.grdPriceLevelSelect
        Me.gdvPriceLevelSelect.GridInit = Nothing
        Me.gdvPriceLevelSelect.Name = "gdvPriceLevelSelect"
        Me.gdvPriceLevelSelect.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvPriceLevelSelect.OptionsCustomization.AllowColumnMoving = False
        Me.gdvPriceLevelSelect.OptionsCustomization.AllowColumnResizing = False
        Me.gdvPriceLevelSelect.OptionsCustomization.AllowFilter = False
        Me.gdvPriceLevelSelect.OptionsCustomization.AllowGroup = False
        Me.gdvPriceLevelSelect.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvPriceLevelSelect.OptionsCustomization.AllowSort = False
        Me.gdvPriceLevelSelect.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvPriceLevelSelect.OptionsNavigation.UseTabKey = False
        Me.gdvPriceLevelSelect.OptionsView.ShowFilterPanelMode = DevExpress.XtraGrid.Views.Base.ShowFilterPanelMode.Never
        Me.gdvPriceLevelSelect.OptionsView.ShowGroupPanel = False
        Me.gdvPriceLevelSelect.OptionsView.ShowIndicator = False
        Me.gdvPriceLevelSelect.ShowBackColourOnSelectedRows = False
        '
        'txtReportGroup
        '
        Me.txtReportGroup.AlwaysExactMatch = False
        Me.txtReportGroup.BrowseButton = Me.btnBrowseReportGroup
        Me.txtReportGroup.BrowseButtonExist = True
        Me.txtReportGroup.Code = ""
        Me.txtReportGroup.Description = ""
        Me.txtReportGroup.DetailsObject = Nothing
        Me.txtReportGroup.DisableMoveToNextField = False
        Me.txtReportGroup.DoNotBrowseEmpty = False
        Me.txtReportGroup.EditValue = ""
        Me.txtReportGroup.HideSelection = True
        Me.txtReportGroup.ID = CType(0, Long)
        Me.txtReportGroup.ImageBrowseButton = Nothing
        Me.txtReportGroup.Location = New System.Drawing.Point(97, 101)
        Me.txtReportGroup.MaxLength = 20
        Me.txtReportGroup.MenuName = ""
        Me.txtReportGroup.MinLength = 0
        Me.txtReportGroup.Mode = LANTAVIA_DX_Controls.DisplayMode.SelectMode
        Me.txtReportGroup.Name = "txtReportGroup"
        Me.txtReportGroup.NumericValue = CType(0, Double)
        Me.txtReportGroup.ParamName = "PRODUCT_REPORTING_GROUP"
        Me.txtReportGroup.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtReportGroup.Properties.MaxLength = 20
        Me.txtReportGroup.Required = False
        Me.txtReportGroup.SearchField1Value = ""
        Me.txtReportGroup.SearchField2Value = ""
        Me.txtReportGroup.ShortcutsEnabled = True
        Me.txtReportGroup.ShowButtonTooltip = False
        Me.txtReportGroup.Size = New System.Drawing.Size(116, 20)
        Me.txtReportGroup.SuppressLookup = False
        Me.txtReportGroup.TabIndex = 13
        Me.txtReportGroup.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'btnBrowseReportGroup
        '
        Me.btnBrowseReportGroup.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseReportGroup.Location = New System.Drawing.Point(217, 101)
        Me.btnBrowseReportGroup.Name = "btnBrowseReportGroup"
        Me.btnBrowseReportGroup.Size = New System.Drawing.Size(24, 22)
        Me.btnBrowseReportGroup.TabIndex = 14
        Me.btnBrowseReportGroup.Text = "..."
        Me.btnBrowseReportGroup.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowseReportGroup.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'lblReportGroup
        '
        Me.lblReportGroup.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblReportGroup.Appearance.Options.UseFont = True
        Me.lblReportGroup.Appearance.Options.UseTextOptions = True
        Me.lblReportGroup.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblReportGroup.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblReportGroup.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblReportGroup.Image = Nothing
        Me.lblReportGroup.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblReportGroup.Location = New System.Drawing.Point(8, 101)
        Me.lblReportGroup.Name = "lblReportGroup"
        Me.lblReportGroup.Size = New System.Drawing.Size(81, 22)
        Me.lblReportGroup.TabIndex = 12
        Me.lblReportGroup.Text = "Report Group"
        Me.lblReportGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseUOM
        '
        Me.btnBrowseUOM.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseUOM.Location = New System.Drawing.Point(217, 78)
        Me.btnBrowseUOM.Name = "btnBrowseUOM"
        Me.btnBrowseUOM.Size = New System.Drawing.Size(24, 21)
        Me.btnBrowseUOM.TabIndex = 11
        Me.btnBrowseUOM.Text = "..."
        Me.btnBrowseUOM.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowseUOM.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'lblUOM
        '
        Me.lblUOM.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUOM.Appearance.Options.UseFont = True
        Me.lblUOM.Appearance.Options.UseTextOptions = True
        Me.lblUOM.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblUOM.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblUOM.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblUOM.Image = Nothing
        Me.lblUOM.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblUOM.Location = New System.Drawing.Point(8, 78)
        Me.lblUOM.Name = "lblUOM"
        Me.lblUOM.Size = New System.Drawing.Size(81, 21)
        Me.lblUOM.TabIndex = 9
        Me.lblUOM.Text = "UOM"
        Me.lblUOM.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtUOM
        '
        Me.txtUOM.AlwaysExactMatch = False
        Me.txtUOM.BrowseButton = Me.btnBrowseUOM
        Me.txtUOM.BrowseButtonExist = True
        Me.txtUOM.Code = ""
        Me.txtUOM.Description = ""
        Me.txtUOM.DetailsObject = Nothing
        Me.txtUOM.DisableMoveToNextField = False
        Me.txtUOM.DoNotBrowseEmpty = False
        Me.txtUOM.EditValue = ""
        Me.txtUOM.HideSelection = True
        Me.txtUOM.ID = CType(0, Long)
        Me.txtUOM.ImageBrowseButton = Nothing
        Me.txtUOM.Location = New System.Drawing.Point(97, 78)
        Me.txtUOM.MaxLength = 20
        Me.txtUOM.MenuName = ""
        Me.txtUOM.MinLength = 0
        Me.txtUOM.Mode = LANTAVIA_DX_Controls.DisplayMode.SelectMode
        Me.txtUOM.Name = "txtUOM"
        Me.txtUOM.NumericValue = CType(0, Double)
        Me.txtUOM.ParamName = "UNIT_OF_MEASURE"
        Me.txtUOM.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtUOM.Properties.MaxLength = 20
        Me.txtUOM.Required = False
        Me.txtUOM.SearchField1Value = ""
        Me.txtUOM.SearchField2Value = ""
        Me.txtUOM.ShortcutsEnabled = True
        Me.txtUOM.ShowButtonTooltip = False
        Me.txtUOM.Size = New System.Drawing.Size(116, 20)
        Me.txtUOM.SuppressLookup = False
        Me.txtUOM.TabIndex = 10
        Me.txtUOM.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'btnBrowseProductStyle
        '
        Me.btnBrowseProductStyle.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseProductStyle.Location = New System.Drawing.Point(217, 54)
        Me.btnBrowseProductStyle.Name = "btnBrowseProductStyle"
        Me.btnBrowseProductStyle.Size = New System.Drawing.Size(24, 21)
        Me.btnBrowseProductStyle.TabIndex = 8
        Me.btnBrowseProductStyle.Text = "..."
        Me.btnBrowseProductStyle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowseProductStyle.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'lblProductStyle
        '
        Me.lblProductStyle.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProductStyle.Appearance.Options.UseFont = True
        Me.lblProductStyle.Appearance.Options.UseTextOptions = True
        Me.lblProductStyle.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblProductStyle.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblProductStyle.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblProductStyle.Image = Nothing
        Me.lblProductStyle.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblProductStyle.Location = New System.Drawing.Point(8, 54)
        Me.lblProductStyle.Name = "lblProductStyle"
        Me.lblProductStyle.Size = New System.Drawing.Size(81, 21)
        Me.lblProductStyle.TabIndex = 6
        Me.lblProductStyle.Text = "Product Style"
        Me.lblProductStyle.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtProductStyle
        '
        Me.txtProductStyle.AlwaysExactMatch = False
        Me.txtProductStyle.BrowseButton = Me.btnBrowseProductStyle
        Me.txtProductStyle.BrowseButtonExist = True
        Me.txtProductStyle.Code = ""
        Me.txtProductStyle.Description = ""
        Me.txtProductStyle.DetailsObject = Nothing
        Me.txtProductStyle.DisableMoveToNextField = False
        Me.txtProductStyle.DoNotBrowseEmpty = False
        Me.txtProductStyle.EditValue = ""
        Me.txtProductStyle.HideSelection = True
        Me.txtProductStyle.ID = CType(0, Long)
        Me.txtProductStyle.ImageBrowseButton = Nothing
        Me.txtProductStyle.Location = New System.Drawing.Point(97, 54)
        Me.txtProductStyle.MaxLength = 20
        Me.txtProductStyle.MenuName = "mnuIMS_ProductStyle_Listbox"
        Me.txtProductStyle.MinLength = 0
        Me.txtProductStyle.Mode = LANTAVIA_DX_Controls.DisplayMode.SelectMode
        Me.txtProductStyle.Name = "txtProductStyle"
        Me.txtProductStyle.NumericValue = CType(0, Double)
        Me.txtProductStyle.ParamName = ""
        Me.txtProductStyle.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtProductStyle.Properties.MaxLength = 20
        Me.txtProductStyle.Required = False
        Me.txtProductStyle.SearchField1Value = ""
        Me.txtProductStyle.SearchField2Value = ""
        Me.txtProductStyle.ShortcutsEnabled = True
        Me.txtProductStyle.ShowButtonTooltip = False
        Me.txtProductStyle.Size = New System.Drawing.Size(116, 20)
        Me.txtProductStyle.SuppressLookup = False
        Me.txtProductStyle.TabIndex = 7
        Me.txtProductStyle.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.txtReportGroup)
        Me.pnlTop.Controls.Add(Me.grdPriceLevelSelect)
        Me.pnlTop.Controls.Add(Me.lblReportGroup)
        Me.pnlTop.Controls.Add(Me.btnBrowseReportGroup)
        Me.pnlTop.Controls.Add(Me.grbMethod)
        Me.pnlTop.Controls.Add(Me.picHandPointer)
        Me.pnlTop.Controls.Add(Me.txtProductGroup)
        Me.pnlTop.Controls.Add(Me.txtUOM)
        Me.pnlTop.Controls.Add(Me.txtProductStyle)
        Me.pnlTop.Controls.Add(Me.txtProduct)
        Me.pnlTop.Controls.Add(Me.dtpEffectiveDate)
        Me.pnlTop.Controls.Add(Me.btnListProducts)
        Me.pnlTop.Controls.Add(Me.lblProdGroup)
        Me.pnlTop.Controls.Add(Me.lblUOM)
        Me.pnlTop.Controls.Add(Me.btnBrowseProdGroup)
        Me.pnlTop.Controls.Add(Me.lblProductStyle)
        Me.pnlTop.Controls.Add(Me.btnBrowseUOM)
        Me.pnlTop.Controls.Add(Me.btnBrowseProductStyle)
        Me.pnlTop.Controls.Add(Me.lblProduct)
        Me.pnlTop.Controls.Add(Me.btnBrowseProduct)
        Me.pnlTop.Controls.Add(Me.lblEffectiveDate)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(1099, 182)
        Me.pnlTop.TabIndex = 0
        '
        'splLeft
        '
        Me.splLeft.Enabled = False
        Me.splLeft.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.splLeft.Location = New System.Drawing.Point(0, 182)
        Me.splLeft.Name = "splLeft"
        Me.splLeft.Size = New System.Drawing.Size(10, 363)
        Me.splLeft.TabIndex = 56
        Me.splLeft.TabStop = False
        '
        'splRight
        '
        Me.splRight.Dock = System.Windows.Forms.DockStyle.Right
        Me.splRight.Enabled = False
        Me.splRight.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.splRight.Location = New System.Drawing.Point(1089, 182)
        Me.splRight.Name = "splRight"
        Me.splRight.Size = New System.Drawing.Size(10, 363)
        Me.splRight.TabIndex = 57
        Me.splRight.TabStop = False
        '
        'grdPriceLevel
        '
        Me.grdPriceLevel.ColourCache = CType(resources.GetObject("grdPriceLevel.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        DataGridCell2.ColumnNumber = 0
        DataGridCell2.RowNumber = -2147483648
        Me.grdPriceLevel.CurrentCell = DataGridCell2
        Me.grdPriceLevel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdPriceLevel.FieldCalculationObject = Nothing
        Me.grdPriceLevel.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdPriceLevel.GridColumnInfo = Nothing
        Me.grdPriceLevel.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdPriceLevel.Location = New System.Drawing.Point(10, 182)
        Me.grdPriceLevel.MainView = Me.gdvPriceLevel
        Me.grdPriceLevel.Name = "grdPriceLevel"
        Me.grdPriceLevel.NextControl = Nothing
        Me.grdPriceLevel.PreviousControl = Nothing
        Me.grdPriceLevel.QueryObject = Nothing
        Me.grdPriceLevel.ReadOnly = False
        Me.grdPriceLevel.ShowTopRow = CType(0, Long)
        Me.grdPriceLevel.Size = New System.Drawing.Size(1079, 363)
        Me.grdPriceLevel.TabIndex = 19
        Me.grdPriceLevel.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvPriceLevel})
        '
        'gdvPriceLevel
        '
        Me.gdvPriceLevel.AllowDetailRowResizing = True
        Me.gdvPriceLevel.DontAutoResizeGridConfig = False
        Me.gdvPriceLevel.GridControl = Me.grdPriceLevel
        Me.gdvPriceLevel.GridInit = Nothing
        Me.gdvPriceLevel.Name = "gdvPriceLevel"
        Me.gdvPriceLevel.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvPriceLevel.OptionsCustomization.AllowFilter = False
        Me.gdvPriceLevel.OptionsCustomization.AllowGroup = False
        Me.gdvPriceLevel.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvPriceLevel.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvPriceLevel.OptionsNavigation.UseTabKey = False
        Me.gdvPriceLevel.OptionsView.ShowGroupPanel = False
        Me.gdvPriceLevel.OptionsView.ShowIndicator = False
        Me.gdvPriceLevel.ShowBackColourOnSelectedRows = False
        '
        'frmProductPriceLevels
        '
        Me.Appearance.Options.UseFont = True
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(1099, 588)
        Me.Controls.Add(Me.grdPriceLevel)
        Me.Controls.Add(Me.splRight)
        Me.Controls.Add(Me.splLeft)
        Me.Controls.Add(Me.pnlTop)
        Me.Controls.Add(Me.pnlExit)
        Me.MinimumSize = New System.Drawing.Size(847, 620)
        Me.Name = "frmProductPriceLevels"
        Me.Text = "Product Price Levels"
        Me.Theme = LANTAVIA_DX_Controls.enumTheme.Constitient
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.pnlExit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlExit.ResumeLayout(False)
        CType(Me.pnlLegendStyle, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkActive.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkSelectAll.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkUnselectAll.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtpEffectiveDate.Properties.CalendarTimeProperties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtpEffectiveDate.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtProduct.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtProductGroup.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picHandPointer.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picHandPointer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbRoundToNoOfDecimal.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grbMethod, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grbMethod.ResumeLayout(False)
        CType(Me.chkPriceByProductStyle.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkApplyGridPct.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRounding.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtAmount.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoSetAmountTo.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoDecreaseBy.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoIncreaseBy.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pnlType, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlType.ResumeLayout(False)
        CType(Me.rdoDollars.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoPercents.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdPriceLevelSelect, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvPriceLevelSelect, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtReportGroup.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtUOM.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtProductStyle.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pnlTop, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlTop.ResumeLayout(False)
        CType(Me.grdPriceLevel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvPriceLevel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
