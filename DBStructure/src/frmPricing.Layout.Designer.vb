Partial Class frmPricing
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPricing))
        Me.pnlExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.btnClear = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnSaveAsNew = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.chkActive = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.lblLastUpdatedDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblLastUpdated = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnSave = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnRateSearch = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.txtMinimumValue = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.lblFixedValue = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtFixedValue = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.PanelMain = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.lblComments = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtComments = New LANTAVIA_DX_Controls.LANTAVIA_DX_Memobox()
        Me.chkRetain12 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.txtPricingTable_12 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnPricingTable_12 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblPricingTable_12 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.chkRetain11 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.txtPricingTable_11 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnPricingTable_11 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblPricingTable_11 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.chkRetain10 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.txtPricingTable_10 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnPricingTable_10 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblPricingTable_10 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblMaximumQtyType = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnBrowseMaximumQtyType = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.txtMaximumQtyType = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.lblMaximumValue = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtMaximumQty = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.lblPricingAuditLog = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.grdPricingAuditLog = New LANTAVIAGrid.XtraDBGrid()
        Me.gdvPricingAuditLog = New LANTAVIAGrid.XtraDBGridView()
        Me.grdQtyBreak = New LANTAVIAGrid.XtraDBGrid()
        Me.gdvQtyBreak = New LANTAVIAGrid.XtraDBGridView()
        Me.lblQtyBreak = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblNotes = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtNotes = New LANTAVIA_DX_Controls.LANTAVIA_DX_Memobox()
        Me.chkRetain9 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.chkRetain8 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.chkRetain7 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.chkRetain6 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.txtPricingTable_7 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.txtPricingTable_8 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.txtPricingTable_9 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.txtPricingTable_6 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnPricingTable_9 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblPricingTable_8 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnPricingTable_6 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnPricingTable_8 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblPricingTable_7 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblPricingTable_9 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnPricingTable_7 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblPricingTable_6 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.chkRetainReviewDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.dtpReviewDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit()
        Me.lblReviewDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.chkRetainEndDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.dtpEndDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit()
        Me.lblEndDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.chkRetain5 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.chkRetain4 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.chkRetain3 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.chkRetain2 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.chkRetain1 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.lblMinimumValue = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnBrowseEffectiveDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.txtPricingTable_3 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.txtPricingTable_4 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.txtPricingTable_5 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.txtPricingTable_2 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.txtPricingTable_1 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.txtPricingCode = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.dtpEffectiveDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit()
        Me.btnPricingTable_5 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblPricingTable_4 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnPricingTable_2 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblEffectiveDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnPricingTable_4 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblPricingTable_3 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblPricingTable_5 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnPricingTable_3 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblPricingTable_2 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblPricingTable_1 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnPricingTable_1 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblPricingCode = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnBrowsePricingCode = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.chkSupplierInit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.txtSupplier = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnBrowseSupplier = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblSupplier = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblClaimAmount = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtClaimAmount = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.chkRetainPricingCode = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.chkRetainEffectiveDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        CType(Me.pnlExit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlExit.SuspendLayout()
        CType(Me.chkActive.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtMinimumValue.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtFixedValue.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PanelMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelMain.SuspendLayout()
        CType(Me.txtComments.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRetain12.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPricingTable_12.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRetain11.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPricingTable_11.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRetain10.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPricingTable_10.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtMaximumQtyType.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtMaximumQty.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdPricingAuditLog, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvPricingAuditLog, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdQtyBreak, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvQtyBreak, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtNotes.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRetain9.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRetain8.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRetain7.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRetain6.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPricingTable_7.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPricingTable_8.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPricingTable_9.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPricingTable_6.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRetainReviewDate.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtpReviewDate.Properties.CalendarTimeProperties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtpReviewDate.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRetainEndDate.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtpEndDate.Properties.CalendarTimeProperties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtpEndDate.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRetain5.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRetain4.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRetain3.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRetain2.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRetain1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPricingTable_3.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPricingTable_4.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPricingTable_5.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPricingTable_2.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPricingTable_1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPricingCode.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtpEffectiveDate.Properties.CalendarTimeProperties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtpEffectiveDate.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkSupplierInit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSupplier.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtClaimAmount.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRetainPricingCode.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRetainEffectiveDate.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlExit
        '
        Me.pnlExit.Controls.Add(Me.btnClear)
        Me.pnlExit.Controls.Add(Me.btnSaveAsNew)
        Me.pnlExit.Controls.Add(Me.chkActive)
        Me.pnlExit.Controls.Add(Me.lblLastUpdatedDate)
        Me.pnlExit.Controls.Add(Me.lblLastUpdated)
        Me.pnlExit.Controls.Add(Me.btnExit)
        Me.pnlExit.Controls.Add(Me.btnSave)
        Me.pnlExit.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlExit.Location = New System.Drawing.Point(0, 802)
        Me.pnlExit.Name = "pnlExit"
        Me.pnlExit.Size = New System.Drawing.Size(1149, 43)
        Me.pnlExit.TabIndex = 1
        '
        'btnClear
        '
        Me.btnClear.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClear.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClear.Appearance.Options.UseFont = True
        Me.btnClear.Appearance.Options.UseTextOptions = True
        Me.btnClear.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnClear.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnClear.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnClear.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnClear.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnClear.Location = New System.Drawing.Point(989, 9)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(72, 25)
        Me.btnClear.TabIndex = 5
        Me.btnClear.Text = "&Clear"
        Me.btnClear.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnClear.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'btnSaveAsNew
        '
        Me.btnSaveAsNew.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSaveAsNew.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSaveAsNew.Appearance.Options.UseFont = True
        Me.btnSaveAsNew.Appearance.Options.UseTextOptions = True
        Me.btnSaveAsNew.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnSaveAsNew.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnSaveAsNew.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveAsNew.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnSaveAsNew.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnSaveAsNew.Location = New System.Drawing.Point(893, 9)
        Me.btnSaveAsNew.Name = "btnSaveAsNew"
        Me.btnSaveAsNew.Size = New System.Drawing.Size(88, 25)
        Me.btnSaveAsNew.TabIndex = 3
        Me.btnSaveAsNew.Text = "&Save as New"
        Me.btnSaveAsNew.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnSaveAsNew.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'chkActive
        '
        Me.chkActive.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkActive.AutoCheck = True
        Me.chkActive.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkActive.EditValue = True
        Me.chkActive.Location = New System.Drawing.Point(16, 9)
        Me.chkActive.Name = "chkActive"
        Me.chkActive.Properties.Appearance.Options.UseTextOptions = True
        Me.chkActive.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkActive.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkActive.Properties.Caption = "Active"
        Me.chkActive.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkActive.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkActive.Size = New System.Drawing.Size(56, 20)
        Me.chkActive.TabIndex = 0
        Me.chkActive.TabStop = False
        Me.chkActive.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLastUpdatedDate
        '
        Me.lblLastUpdatedDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLastUpdatedDate.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblLastUpdatedDate.Appearance.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblLastUpdatedDate.Appearance.Options.UseFont = True
        Me.lblLastUpdatedDate.Appearance.Options.UseForeColor = True
        Me.lblLastUpdatedDate.Appearance.Options.UseTextOptions = True
        Me.lblLastUpdatedDate.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.lblLastUpdatedDate.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblLastUpdatedDate.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblLastUpdatedDate.Image = Nothing
        Me.lblLastUpdatedDate.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblLastUpdatedDate.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblLastUpdatedDate.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblLastUpdatedDate.Location = New System.Drawing.Point(167, 9)
        Me.lblLastUpdatedDate.Name = "lblLastUpdatedDate"
        Me.lblLastUpdatedDate.Size = New System.Drawing.Size(184, 25)
        Me.lblLastUpdatedDate.TabIndex = 2
        Me.lblLastUpdatedDate.Tag = "DATE_AndTime"
        Me.lblLastUpdatedDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLastUpdated
        '
        Me.lblLastUpdated.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLastUpdated.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblLastUpdated.Appearance.Options.UseFont = True
        Me.lblLastUpdated.Appearance.Options.UseTextOptions = True
        Me.lblLastUpdated.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblLastUpdated.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblLastUpdated.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblLastUpdated.Image = Nothing
        Me.lblLastUpdated.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblLastUpdated.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblLastUpdated.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblLastUpdated.Location = New System.Drawing.Point(88, 9)
        Me.lblLastUpdated.Name = "lblLastUpdated"
        Me.lblLastUpdated.Size = New System.Drawing.Size(72, 25)
        Me.lblLastUpdated.TabIndex = 1
        Me.lblLastUpdated.Text = "Last Updated"
        Me.lblLastUpdated.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Appearance.Options.UseFont = True
        Me.btnExit.Appearance.Options.UseTextOptions = True
        Me.btnExit.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnExit.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnExit.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnExit.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnExit.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnExit.Location = New System.Drawing.Point(1069, 9)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 25)
        Me.btnExit.TabIndex = 6
        Me.btnExit.Text = "E&xit"
        Me.btnExit.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnExit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Appearance.Options.UseFont = True
        Me.btnSave.Appearance.Options.UseTextOptions = True
        Me.btnSave.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnSave.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnSave.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSave.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnSave.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnSave.Location = New System.Drawing.Point(909, 9)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(72, 25)
        Me.btnSave.TabIndex = 4
        Me.btnSave.Text = "&Save"
        Me.btnSave.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnSave.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'btnRateSearch
        '
        Me.btnRateSearch.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRateSearch.Appearance.Options.UseFont = True
        Me.btnRateSearch.Appearance.Options.UseTextOptions = True
        Me.btnRateSearch.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnRateSearch.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnRateSearch.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnRateSearch.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnRateSearch.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnRateSearch.Location = New System.Drawing.Point(581, 24)
        Me.btnRateSearch.Name = "btnRateSearch"
        Me.btnRateSearch.Size = New System.Drawing.Size(88, 25)
        Me.btnRateSearch.TabIndex = 58
        Me.btnRateSearch.TabStop = False
        Me.btnRateSearch.Text = "&Rate Search"
        Me.btnRateSearch.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnRateSearch.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'txtMinimumValue
        '
        Me.txtMinimumValue.DisableMoveToNextField = False
        Me.txtMinimumValue.HideSelection = True
        Me.txtMinimumValue.Location = New System.Drawing.Point(201, 473)
        Me.txtMinimumValue.MaxLength = 0
        Me.txtMinimumValue.MinLength = 0
        Me.txtMinimumValue.Name = "txtMinimumValue"
        Me.txtMinimumValue.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtMinimumValue.Properties.Appearance.Options.UseTextOptions = True
        Me.txtMinimumValue.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtMinimumValue.Required = False
        Me.txtMinimumValue.ShortcutsEnabled = True
        Me.txtMinimumValue.Size = New System.Drawing.Size(120, 20)
        Me.txtMinimumValue.TabIndex = 56
        Me.txtMinimumValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'lblFixedValue
        '
        Me.lblFixedValue.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFixedValue.Appearance.Options.UseFont = True
        Me.lblFixedValue.Appearance.Options.UseTextOptions = True
        Me.lblFixedValue.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblFixedValue.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblFixedValue.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblFixedValue.Image = Nothing
        Me.lblFixedValue.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblFixedValue.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblFixedValue.Location = New System.Drawing.Point(121, 447)
        Me.lblFixedValue.Name = "lblFixedValue"
        Me.lblFixedValue.Size = New System.Drawing.Size(72, 20)
        Me.lblFixedValue.TabIndex = 53
        Me.lblFixedValue.Text = "Value"
        Me.lblFixedValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtFixedValue
        '
        Me.txtFixedValue.DisableMoveToNextField = False
        Me.txtFixedValue.HideSelection = True
        Me.txtFixedValue.Location = New System.Drawing.Point(201, 447)
        Me.txtFixedValue.MaxLength = 0
        Me.txtFixedValue.MinLength = 0
        Me.txtFixedValue.Name = "txtFixedValue"
        Me.txtFixedValue.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtFixedValue.Properties.Appearance.Options.UseTextOptions = True
        Me.txtFixedValue.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtFixedValue.Required = False
        Me.txtFixedValue.ShortcutsEnabled = True
        Me.txtFixedValue.Size = New System.Drawing.Size(120, 20)
        Me.txtFixedValue.TabIndex = 54
        Me.txtFixedValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'PanelMain
        '
        Me.PanelMain.Controls.Add(Me.lblComments)
        Me.PanelMain.Controls.Add(Me.txtComments)
        Me.PanelMain.Controls.Add(Me.btnRateSearch)
        Me.PanelMain.Controls.Add(Me.chkRetain12)
        Me.PanelMain.Controls.Add(Me.txtPricingTable_12)
        Me.PanelMain.Controls.Add(Me.btnPricingTable_12)
        Me.PanelMain.Controls.Add(Me.lblPricingTable_12)
        Me.PanelMain.Controls.Add(Me.chkRetain11)
        Me.PanelMain.Controls.Add(Me.txtPricingTable_11)
        Me.PanelMain.Controls.Add(Me.btnPricingTable_11)
        Me.PanelMain.Controls.Add(Me.lblPricingTable_11)
        Me.PanelMain.Controls.Add(Me.chkRetain10)
        Me.PanelMain.Controls.Add(Me.txtPricingTable_10)
        Me.PanelMain.Controls.Add(Me.btnPricingTable_10)
        Me.PanelMain.Controls.Add(Me.lblPricingTable_10)
        Me.PanelMain.Controls.Add(Me.lblMaximumQtyType)
        Me.PanelMain.Controls.Add(Me.btnBrowseMaximumQtyType)
        Me.PanelMain.Controls.Add(Me.txtMaximumQtyType)
        Me.PanelMain.Controls.Add(Me.lblMaximumValue)
        Me.PanelMain.Controls.Add(Me.txtMaximumQty)
        Me.PanelMain.Controls.Add(Me.lblPricingAuditLog)
        Me.PanelMain.Controls.Add(Me.grdPricingAuditLog)
        Me.PanelMain.Controls.Add(Me.grdQtyBreak)
        Me.PanelMain.Controls.Add(Me.lblQtyBreak)
        Me.PanelMain.Controls.Add(Me.lblNotes)
        Me.PanelMain.Controls.Add(Me.txtNotes)
        Me.PanelMain.Controls.Add(Me.chkRetain9)
        Me.PanelMain.Controls.Add(Me.chkRetain8)
        Me.PanelMain.Controls.Add(Me.chkRetain7)
        Me.PanelMain.Controls.Add(Me.chkRetain6)
        Me.PanelMain.Controls.Add(Me.txtPricingTable_7)
        Me.PanelMain.Controls.Add(Me.txtPricingTable_8)
        Me.PanelMain.Controls.Add(Me.txtPricingTable_9)
        Me.PanelMain.Controls.Add(Me.txtPricingTable_6)
        Me.PanelMain.Controls.Add(Me.btnPricingTable_9)
        Me.PanelMain.Controls.Add(Me.lblPricingTable_8)
        Me.PanelMain.Controls.Add(Me.btnPricingTable_6)
        Me.PanelMain.Controls.Add(Me.btnPricingTable_8)
        Me.PanelMain.Controls.Add(Me.lblPricingTable_7)
        Me.PanelMain.Controls.Add(Me.lblPricingTable_9)
        Me.PanelMain.Controls.Add(Me.btnPricingTable_7)
        Me.PanelMain.Controls.Add(Me.lblPricingTable_6)
        Me.PanelMain.Controls.Add(Me.chkRetainReviewDate)
        Me.PanelMain.Controls.Add(Me.dtpReviewDate)
        Me.PanelMain.Controls.Add(Me.lblReviewDate)
        Me.PanelMain.Controls.Add(Me.chkRetainEndDate)
        Me.PanelMain.Controls.Add(Me.dtpEndDate)
        Me.PanelMain.Controls.Add(Me.lblEndDate)
        Me.PanelMain.Controls.Add(Me.chkRetain5)
        Me.PanelMain.Controls.Add(Me.chkRetain4)
        Me.PanelMain.Controls.Add(Me.chkRetain3)
        Me.PanelMain.Controls.Add(Me.chkRetain2)
        Me.PanelMain.Controls.Add(Me.chkRetain1)
        Me.PanelMain.Controls.Add(Me.lblMinimumValue)
        Me.PanelMain.Controls.Add(Me.txtMinimumValue)
        Me.PanelMain.Controls.Add(Me.btnBrowseEffectiveDate)
        Me.PanelMain.Controls.Add(Me.txtPricingTable_3)
        Me.PanelMain.Controls.Add(Me.txtPricingTable_4)
        Me.PanelMain.Controls.Add(Me.txtPricingTable_5)
        Me.PanelMain.Controls.Add(Me.txtPricingTable_2)
        Me.PanelMain.Controls.Add(Me.txtPricingTable_1)
        Me.PanelMain.Controls.Add(Me.txtPricingCode)
        Me.PanelMain.Controls.Add(Me.dtpEffectiveDate)
        Me.PanelMain.Controls.Add(Me.btnPricingTable_5)
        Me.PanelMain.Controls.Add(Me.lblPricingTable_4)
        Me.PanelMain.Controls.Add(Me.btnPricingTable_2)
        Me.PanelMain.Controls.Add(Me.lblEffectiveDate)
        Me.PanelMain.Controls.Add(Me.btnPricingTable_4)
        Me.PanelMain.Controls.Add(Me.lblPricingTable_3)
        Me.PanelMain.Controls.Add(Me.lblPricingTable_5)
        Me.PanelMain.Controls.Add(Me.btnPricingTable_3)
        Me.PanelMain.Controls.Add(Me.lblPricingTable_2)
        Me.PanelMain.Controls.Add(Me.lblPricingTable_1)
        Me.PanelMain.Controls.Add(Me.btnPricingTable_1)
        Me.PanelMain.Controls.Add(Me.lblPricingCode)
        Me.PanelMain.Controls.Add(Me.btnBrowsePricingCode)
        Me.PanelMain.Controls.Add(Me.lblFixedValue)
        Me.PanelMain.Controls.Add(Me.txtFixedValue)
        Me.PanelMain.Controls.Add(Me.chkSupplierInit)
        Me.PanelMain.Controls.Add(Me.txtSupplier)
        Me.PanelMain.Controls.Add(Me.btnBrowseSupplier)
        Me.PanelMain.Controls.Add(Me.lblSupplier)
        Me.PanelMain.Controls.Add(Me.lblClaimAmount)
        Me.PanelMain.Controls.Add(Me.txtClaimAmount)
        Me.PanelMain.Controls.Add(Me.chkRetainPricingCode)
        Me.PanelMain.Controls.Add(Me.chkRetainEffectiveDate)
        Me.PanelMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelMain.Location = New System.Drawing.Point(0, 0)
        Me.PanelMain.Name = "PanelMain"
        Me.PanelMain.Size = New System.Drawing.Size(1149, 802)
        Me.PanelMain.TabIndex = 0
        '
        'lblComments
        '
        Me.lblComments.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblComments.Appearance.Options.UseFont = True
        Me.lblComments.Appearance.Options.UseTextOptions = True
        Me.lblComments.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblComments.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblComments.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblComments.Image = Nothing
        Me.lblComments.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblComments.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblComments.Location = New System.Drawing.Point(678, 345)
        Me.lblComments.Name = "lblComments"
        Me.lblComments.Size = New System.Drawing.Size(78, 20)
        Me.lblComments.TabIndex = 88
        Me.lblComments.Text = "Comments"
        Me.lblComments.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblComments.Visible = False
        '
        'txtComments
        '
        Me.txtComments.HideSelection = True
        Me.txtComments.Location = New System.Drawing.Point(764, 345)
        Me.txtComments.MaxLength = 0
        Me.txtComments.MinLength = 0
        Me.txtComments.Multiline = True
        Me.txtComments.Name = "txtComments"
        Me.txtComments.Properties.Appearance.Options.UseTextOptions = True
        Me.txtComments.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtComments.Required = False
        Me.txtComments.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtComments.Size = New System.Drawing.Size(360, 93)
        Me.txtComments.TabIndex = 89
        Me.txtComments.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtComments.Visible = False
        Me.txtComments.WordWrap = True
        '
        'chkRetain12
        '
        Me.chkRetain12.AutoCheck = True
        Me.chkRetain12.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRetain12.Location = New System.Drawing.Point(484, 420)
        Me.chkRetain12.Name = "chkRetain12"
        Me.chkRetain12.Properties.Appearance.Options.UseTextOptions = True
        Me.chkRetain12.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkRetain12.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain12.Properties.Caption = "Retain Value"
        Me.chkRetain12.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain12.Size = New System.Drawing.Size(120, 20)
        Me.chkRetain12.TabIndex = 87
        Me.chkRetain12.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtPricingTable_12
        '
        Me.txtPricingTable_12.AlwaysExactMatch = False
        Me.txtPricingTable_12.BrowseButton = Nothing
        Me.txtPricingTable_12.BrowseButtonExist = True
        Me.txtPricingTable_12.Code = ""
        Me.txtPricingTable_12.Description = ""
        Me.txtPricingTable_12.DetailsObject = Nothing
        Me.txtPricingTable_12.DisableMoveToNextField = True
        Me.txtPricingTable_12.DoNotBrowseEmpty = False
        Me.txtPricingTable_12.EditValue = ""
        Me.txtPricingTable_12.HideSelection = True
        Me.txtPricingTable_12.ID = CType(0, Long)
        Me.txtPricingTable_12.ImageBrowseButton = Nothing
        Me.txtPricingTable_12.Location = New System.Drawing.Point(201, 418)
        Me.txtPricingTable_12.MaxLength = 20
        Me.txtPricingTable_12.MenuName = ""
        Me.txtPricingTable_12.MinLength = 0
        Me.txtPricingTable_12.Mode = LANTAVIA_DX_Controls.DisplayMode.ReadOnly
        Me.txtPricingTable_12.Name = "txtPricingTable_12"
        Me.txtPricingTable_12.NumericValue = CType(0R, Double)
        Me.txtPricingTable_12.ParamName = ""
        Me.txtPricingTable_12.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtPricingTable_12.Properties.Appearance.Options.UseTextOptions = True
        Me.txtPricingTable_12.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtPricingTable_12.Properties.MaxLength = 20
        Me.txtPricingTable_12.Required = False
        Me.txtPricingTable_12.SearchField1Value = ""
        Me.txtPricingTable_12.SearchField2Value = ""
        Me.txtPricingTable_12.ShortcutsEnabled = True
        Me.txtPricingTable_12.ShowButtonTooltip = False
        Me.txtPricingTable_12.Size = New System.Drawing.Size(241, 20)
        Me.txtPricingTable_12.SuppressLookup = False
        Me.txtPricingTable_12.TabIndex = 85
        Me.txtPricingTable_12.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtPricingTable_12.Visible = False
        '
        'btnPricingTable_12
        '
        Me.btnPricingTable_12.Appearance.Options.UseTextOptions = True
        Me.btnPricingTable_12.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnPricingTable_12.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnPricingTable_12.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPricingTable_12.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnPricingTable_12.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnPricingTable_12.Location = New System.Drawing.Point(451, 418)
        Me.btnPricingTable_12.Name = "btnPricingTable_12"
        Me.btnPricingTable_12.Size = New System.Drawing.Size(24, 21)
        Me.btnPricingTable_12.TabIndex = 86
        Me.btnPricingTable_12.Text = "..."
        Me.btnPricingTable_12.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnPricingTable_12.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnPricingTable_12.Visible = False
        '
        'lblPricingTable_12
        '
        Me.lblPricingTable_12.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPricingTable_12.Appearance.Options.UseFont = True
        Me.lblPricingTable_12.Appearance.Options.UseTextOptions = True
        Me.lblPricingTable_12.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblPricingTable_12.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblPricingTable_12.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblPricingTable_12.Image = Nothing
        Me.lblPricingTable_12.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPricingTable_12.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblPricingTable_12.Location = New System.Drawing.Point(8, 418)
        Me.lblPricingTable_12.Name = "lblPricingTable_12"
        Me.lblPricingTable_12.Size = New System.Drawing.Size(185, 20)
        Me.lblPricingTable_12.TabIndex = 84
        Me.lblPricingTable_12.Text = "Pricing Table 12"
        Me.lblPricingTable_12.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblPricingTable_12.Visible = False
        '
        'chkRetain11
        '
        Me.chkRetain11.AutoCheck = True
        Me.chkRetain11.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRetain11.Location = New System.Drawing.Point(484, 392)
        Me.chkRetain11.Name = "chkRetain11"
        Me.chkRetain11.Properties.Appearance.Options.UseTextOptions = True
        Me.chkRetain11.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkRetain11.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain11.Properties.Caption = "Retain Value"
        Me.chkRetain11.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain11.Size = New System.Drawing.Size(120, 20)
        Me.chkRetain11.TabIndex = 83
        Me.chkRetain11.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtPricingTable_11
        '
        Me.txtPricingTable_11.AlwaysExactMatch = False
        Me.txtPricingTable_11.BrowseButton = Nothing
        Me.txtPricingTable_11.BrowseButtonExist = True
        Me.txtPricingTable_11.Code = ""
        Me.txtPricingTable_11.Description = ""
        Me.txtPricingTable_11.DetailsObject = Nothing
        Me.txtPricingTable_11.DisableMoveToNextField = True
        Me.txtPricingTable_11.DoNotBrowseEmpty = False
        Me.txtPricingTable_11.EditValue = ""
        Me.txtPricingTable_11.HideSelection = True
        Me.txtPricingTable_11.ID = CType(0, Long)
        Me.txtPricingTable_11.ImageBrowseButton = Nothing
        Me.txtPricingTable_11.Location = New System.Drawing.Point(201, 390)
        Me.txtPricingTable_11.MaxLength = 20
        Me.txtPricingTable_11.MenuName = ""
        Me.txtPricingTable_11.MinLength = 0
        Me.txtPricingTable_11.Mode = LANTAVIA_DX_Controls.DisplayMode.ReadOnly
        Me.txtPricingTable_11.Name = "txtPricingTable_11"
        Me.txtPricingTable_11.NumericValue = CType(0R, Double)
        Me.txtPricingTable_11.ParamName = ""
        Me.txtPricingTable_11.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtPricingTable_11.Properties.Appearance.Options.UseTextOptions = True
        Me.txtPricingTable_11.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtPricingTable_11.Properties.MaxLength = 20
        Me.txtPricingTable_11.Required = False
        Me.txtPricingTable_11.SearchField1Value = ""
        Me.txtPricingTable_11.SearchField2Value = ""
        Me.txtPricingTable_11.ShortcutsEnabled = True
        Me.txtPricingTable_11.ShowButtonTooltip = False
        Me.txtPricingTable_11.Size = New System.Drawing.Size(241, 20)
        Me.txtPricingTable_11.SuppressLookup = False
        Me.txtPricingTable_11.TabIndex = 81
        Me.txtPricingTable_11.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtPricingTable_11.Visible = False
        '
        'btnPricingTable_11
        '
        Me.btnPricingTable_11.Appearance.Options.UseTextOptions = True
        Me.btnPricingTable_11.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnPricingTable_11.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnPricingTable_11.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPricingTable_11.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnPricingTable_11.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnPricingTable_11.Location = New System.Drawing.Point(451, 390)
        Me.btnPricingTable_11.Name = "btnPricingTable_11"
        Me.btnPricingTable_11.Size = New System.Drawing.Size(24, 21)
        Me.btnPricingTable_11.TabIndex = 82
        Me.btnPricingTable_11.Text = "..."
        Me.btnPricingTable_11.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnPricingTable_11.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnPricingTable_11.Visible = False
        '
        'lblPricingTable_11
        '
        Me.lblPricingTable_11.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPricingTable_11.Appearance.Options.UseFont = True
        Me.lblPricingTable_11.Appearance.Options.UseTextOptions = True
        Me.lblPricingTable_11.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblPricingTable_11.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblPricingTable_11.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblPricingTable_11.Image = Nothing
        Me.lblPricingTable_11.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPricingTable_11.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblPricingTable_11.Location = New System.Drawing.Point(8, 390)
        Me.lblPricingTable_11.Name = "lblPricingTable_11"
        Me.lblPricingTable_11.Size = New System.Drawing.Size(185, 20)
        Me.lblPricingTable_11.TabIndex = 80
        Me.lblPricingTable_11.Text = "Pricing Table 11"
        Me.lblPricingTable_11.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblPricingTable_11.Visible = False
        '
        'chkRetain10
        '
        Me.chkRetain10.AutoCheck = True
        Me.chkRetain10.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRetain10.Location = New System.Drawing.Point(484, 364)
        Me.chkRetain10.Name = "chkRetain10"
        Me.chkRetain10.Properties.Appearance.Options.UseTextOptions = True
        Me.chkRetain10.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkRetain10.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain10.Properties.Caption = "Retain Value"
        Me.chkRetain10.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain10.Size = New System.Drawing.Size(120, 20)
        Me.chkRetain10.TabIndex = 79
        Me.chkRetain10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtPricingTable_10
        '
        Me.txtPricingTable_10.AlwaysExactMatch = False
        Me.txtPricingTable_10.BrowseButton = Nothing
        Me.txtPricingTable_10.BrowseButtonExist = True
        Me.txtPricingTable_10.Code = ""
        Me.txtPricingTable_10.Description = ""
        Me.txtPricingTable_10.DetailsObject = Nothing
        Me.txtPricingTable_10.DisableMoveToNextField = True
        Me.txtPricingTable_10.DoNotBrowseEmpty = False
        Me.txtPricingTable_10.EditValue = ""
        Me.txtPricingTable_10.HideSelection = True
        Me.txtPricingTable_10.ID = CType(0, Long)
        Me.txtPricingTable_10.ImageBrowseButton = Nothing
        Me.txtPricingTable_10.Location = New System.Drawing.Point(201, 362)
        Me.txtPricingTable_10.MaxLength = 20
        Me.txtPricingTable_10.MenuName = ""
        Me.txtPricingTable_10.MinLength = 0
        Me.txtPricingTable_10.Mode = LANTAVIA_DX_Controls.DisplayMode.ReadOnly
        Me.txtPricingTable_10.Name = "txtPricingTable_10"
        Me.txtPricingTable_10.NumericValue = CType(0R, Double)
        Me.txtPricingTable_10.ParamName = ""
        Me.txtPricingTable_10.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtPricingTable_10.Properties.Appearance.Options.UseTextOptions = True
        Me.txtPricingTable_10.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtPricingTable_10.Properties.MaxLength = 20
        Me.txtPricingTable_10.Required = False
        Me.txtPricingTable_10.SearchField1Value = ""
        Me.txtPricingTable_10.SearchField2Value = ""
        Me.txtPricingTable_10.ShortcutsEnabled = True
        Me.txtPricingTable_10.ShowButtonTooltip = False
        Me.txtPricingTable_10.Size = New System.Drawing.Size(241, 20)
        Me.txtPricingTable_10.SuppressLookup = False
        Me.txtPricingTable_10.TabIndex = 77
        Me.txtPricingTable_10.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtPricingTable_10.Visible = False
        '
        'btnPricingTable_10
        '
        Me.btnPricingTable_10.Appearance.Options.UseTextOptions = True
        Me.btnPricingTable_10.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnPricingTable_10.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnPricingTable_10.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPricingTable_10.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnPricingTable_10.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnPricingTable_10.Location = New System.Drawing.Point(451, 362)
        Me.btnPricingTable_10.Name = "btnPricingTable_10"
        Me.btnPricingTable_10.Size = New System.Drawing.Size(24, 21)
        Me.btnPricingTable_10.TabIndex = 78
        Me.btnPricingTable_10.Text = "..."
        Me.btnPricingTable_10.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnPricingTable_10.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnPricingTable_10.Visible = False
        '
        'lblPricingTable_10
        '
        Me.lblPricingTable_10.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPricingTable_10.Appearance.Options.UseFont = True
        Me.lblPricingTable_10.Appearance.Options.UseTextOptions = True
        Me.lblPricingTable_10.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblPricingTable_10.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblPricingTable_10.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblPricingTable_10.Image = Nothing
        Me.lblPricingTable_10.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPricingTable_10.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblPricingTable_10.Location = New System.Drawing.Point(8, 362)
        Me.lblPricingTable_10.Name = "lblPricingTable_10"
        Me.lblPricingTable_10.Size = New System.Drawing.Size(185, 20)
        Me.lblPricingTable_10.TabIndex = 76
        Me.lblPricingTable_10.Text = "Pricing Table 10"
        Me.lblPricingTable_10.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblPricingTable_10.Visible = False
        '
        'lblMaximumQtyType
        '
        Me.lblMaximumQtyType.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMaximumQtyType.Appearance.Options.UseFont = True
        Me.lblMaximumQtyType.Appearance.Options.UseTextOptions = True
        Me.lblMaximumQtyType.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblMaximumQtyType.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblMaximumQtyType.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblMaximumQtyType.Image = Nothing
        Me.lblMaximumQtyType.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblMaximumQtyType.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblMaximumQtyType.Location = New System.Drawing.Point(321, 499)
        Me.lblMaximumQtyType.Name = "lblMaximumQtyType"
        Me.lblMaximumQtyType.Size = New System.Drawing.Size(33, 20)
        Me.lblMaximumQtyType.TabIndex = 75
        Me.lblMaximumQtyType.Text = "Type"
        Me.lblMaximumQtyType.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseMaximumQtyType
        '
        Me.btnBrowseMaximumQtyType.Appearance.Options.UseTextOptions = True
        Me.btnBrowseMaximumQtyType.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnBrowseMaximumQtyType.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnBrowseMaximumQtyType.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseMaximumQtyType.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnBrowseMaximumQtyType.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnBrowseMaximumQtyType.Location = New System.Drawing.Point(451, 498)
        Me.btnBrowseMaximumQtyType.Name = "btnBrowseMaximumQtyType"
        Me.btnBrowseMaximumQtyType.Size = New System.Drawing.Size(24, 21)
        Me.btnBrowseMaximumQtyType.TabIndex = 74
        Me.btnBrowseMaximumQtyType.Text = "..."
        Me.btnBrowseMaximumQtyType.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowseMaximumQtyType.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'txtMaximumQtyType
        '
        Me.txtMaximumQtyType.AlwaysExactMatch = False
        Me.txtMaximumQtyType.BrowseButton = Me.btnBrowseMaximumQtyType
        Me.txtMaximumQtyType.BrowseButtonExist = True
        Me.txtMaximumQtyType.Code = ""
        Me.txtMaximumQtyType.Description = ""
        Me.txtMaximumQtyType.DetailsObject = Nothing
        Me.txtMaximumQtyType.DisableMoveToNextField = True
        Me.txtMaximumQtyType.DoNotBrowseEmpty = False
        Me.txtMaximumQtyType.EditValue = ""
        Me.txtMaximumQtyType.HideSelection = True
        Me.txtMaximumQtyType.ID = CType(0, Long)
        Me.txtMaximumQtyType.ImageBrowseButton = Nothing
        Me.txtMaximumQtyType.Location = New System.Drawing.Point(357, 499)
        Me.txtMaximumQtyType.MaxLength = 20
        Me.txtMaximumQtyType.MenuName = ""
        Me.txtMaximumQtyType.MinLength = 0
        Me.txtMaximumQtyType.Mode = LANTAVIA_DX_Controls.DisplayMode.Lookup
        Me.txtMaximumQtyType.Name = "txtMaximumQtyType"
        Me.txtMaximumQtyType.NumericValue = CType(0R, Double)
        Me.txtMaximumQtyType.ParamName = "PRICING_MAX_VALUE_TYPE"
        Me.txtMaximumQtyType.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtMaximumQtyType.Properties.Appearance.Options.UseTextOptions = True
        Me.txtMaximumQtyType.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtMaximumQtyType.Properties.MaxLength = 20
        Me.txtMaximumQtyType.Required = False
        Me.txtMaximumQtyType.SearchField1Value = ""
        Me.txtMaximumQtyType.SearchField2Value = ""
        Me.txtMaximumQtyType.ShortcutsEnabled = True
        Me.txtMaximumQtyType.ShowButtonTooltip = False
        Me.txtMaximumQtyType.Size = New System.Drawing.Size(85, 20)
        Me.txtMaximumQtyType.SuppressLookup = False
        Me.txtMaximumQtyType.TabIndex = 73
        Me.txtMaximumQtyType.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'lblMaximumValue
        '
        Me.lblMaximumValue.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMaximumValue.Appearance.Options.UseFont = True
        Me.lblMaximumValue.Appearance.Options.UseTextOptions = True
        Me.lblMaximumValue.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblMaximumValue.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblMaximumValue.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblMaximumValue.Image = Nothing
        Me.lblMaximumValue.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblMaximumValue.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblMaximumValue.Location = New System.Drawing.Point(89, 499)
        Me.lblMaximumValue.Name = "lblMaximumValue"
        Me.lblMaximumValue.Size = New System.Drawing.Size(104, 20)
        Me.lblMaximumValue.TabIndex = 72
        Me.lblMaximumValue.Text = "Maximum Qty"
        Me.lblMaximumValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtMaximumQty
        '
        Me.txtMaximumQty.AlwaysExactMatch = False
        Me.txtMaximumQty.BrowseButton = Nothing
        Me.txtMaximumQty.BrowseButtonExist = True
        Me.txtMaximumQty.Code = ""
        Me.txtMaximumQty.Description = ""
        Me.txtMaximumQty.DetailsObject = Nothing
        Me.txtMaximumQty.DisableMoveToNextField = True
        Me.txtMaximumQty.DoNotBrowseEmpty = False
        Me.txtMaximumQty.EditValue = ""
        Me.txtMaximumQty.HideSelection = True
        Me.txtMaximumQty.ID = CType(0, Long)
        Me.txtMaximumQty.ImageBrowseButton = Nothing
        Me.txtMaximumQty.Location = New System.Drawing.Point(201, 499)
        Me.txtMaximumQty.MaxLength = 20
        Me.txtMaximumQty.MenuName = ""
        Me.txtMaximumQty.MinLength = 0
        Me.txtMaximumQty.Mode = LANTAVIA_DX_Controls.DisplayMode.ReadOnly
        Me.txtMaximumQty.Name = "txtMaximumQty"
        Me.txtMaximumQty.NumericValue = CType(0R, Double)
        Me.txtMaximumQty.ParamName = ""
        Me.txtMaximumQty.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtMaximumQty.Properties.Appearance.Options.UseTextOptions = True
        Me.txtMaximumQty.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtMaximumQty.Properties.MaxLength = 20
        Me.txtMaximumQty.Required = False
        Me.txtMaximumQty.SearchField1Value = ""
        Me.txtMaximumQty.SearchField2Value = ""
        Me.txtMaximumQty.ShortcutsEnabled = True
        Me.txtMaximumQty.ShowButtonTooltip = False
        Me.txtMaximumQty.Size = New System.Drawing.Size(120, 20)
        Me.txtMaximumQty.SuppressLookup = False
        Me.txtMaximumQty.TabIndex = 71
        Me.txtMaximumQty.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtMaximumQty.Visible = False
        '
        'lblPricingAuditLog
        '
        Me.lblPricingAuditLog.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPricingAuditLog.Appearance.Options.UseFont = True
        Me.lblPricingAuditLog.Appearance.Options.UseTextOptions = True
        Me.lblPricingAuditLog.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.lblPricingAuditLog.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblPricingAuditLog.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblPricingAuditLog.Image = Nothing
        Me.lblPricingAuditLog.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPricingAuditLog.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblPricingAuditLog.Location = New System.Drawing.Point(678, 25)
        Me.lblPricingAuditLog.Name = "lblPricingAuditLog"
        Me.lblPricingAuditLog.Size = New System.Drawing.Size(130, 26)
        Me.lblPricingAuditLog.TabIndex = 70
        Me.lblPricingAuditLog.Text = "User change log"
        Me.lblPricingAuditLog.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPricingAuditLog.Visible = False
        '
        'grdPricingAuditLog
        '
        Me.grdPricingAuditLog.ColourCache = CType(resources.GetObject("grdPricingAuditLog.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        Me.grdPricingAuditLog.FieldCalculationObject = Nothing
        Me.grdPricingAuditLog.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdPricingAuditLog.GridColumnInfo = Nothing
        Me.grdPricingAuditLog.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdPricingAuditLog.Location = New System.Drawing.Point(678, 54)
        Me.grdPricingAuditLog.MainView = Me.gdvPricingAuditLog
        Me.grdPricingAuditLog.Name = "grdPricingAuditLog"
        Me.grdPricingAuditLog.NextControl = Nothing
        Me.grdPricingAuditLog.PreviousControl = Nothing
        Me.grdPricingAuditLog.QueryObject = Nothing
        Me.grdPricingAuditLog.ReadOnly = False
        Me.grdPricingAuditLog.ShowTopRow = CType(0, Long)
        Me.grdPricingAuditLog.Size = New System.Drawing.Size(446, 276)
        Me.grdPricingAuditLog.TabIndex = 69
        Me.grdPricingAuditLog.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvPricingAuditLog})
        Me.grdPricingAuditLog.Visible = False
        '
        'gdvPricingAuditLog
        '
        Me.gdvPricingAuditLog.AllowDetailRowResizing = True
        Me.gdvPricingAuditLog.DontAutoResizeGridConfig = False
        Me.gdvPricingAuditLog.GridControl = Me.grdPricingAuditLog
        Me.gdvPricingAuditLog.GridInit = Nothing
        Me.gdvPricingAuditLog.Name = "gdvPricingAuditLog"
        Me.gdvPricingAuditLog.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvPricingAuditLog.OptionsCustomization.AllowGroup = False
        Me.gdvPricingAuditLog.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvPricingAuditLog.OptionsCustomization.AllowRowSizing = True
        Me.gdvPricingAuditLog.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvPricingAuditLog.OptionsNavigation.UseTabKey = False
        Me.gdvPricingAuditLog.OptionsSelection.EnableAppearanceFocusedCell = False
        Me.gdvPricingAuditLog.OptionsView.ShowFilterPanelMode = DevExpress.XtraGrid.Views.Base.ShowFilterPanelMode.Never
        Me.gdvPricingAuditLog.OptionsView.ShowGroupPanel = False
        Me.gdvPricingAuditLog.OptionsView.ShowIndicator = False
        Me.gdvPricingAuditLog.ShowBackColourOnSelectedRows = False
        '
        'grdQtyBreak
        '
        Me.grdQtyBreak.AllowSorting = False
        Me.grdQtyBreak.ColourCache = CType(resources.GetObject("grdQtyBreak.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        Me.grdQtyBreak.FieldCalculationObject = Nothing
        Me.grdQtyBreak.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdQtyBreak.GridColumnInfo = Nothing
        Me.grdQtyBreak.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdQtyBreak.Location = New System.Drawing.Point(201, 529)
        Me.grdQtyBreak.MainView = Me.gdvQtyBreak
        Me.grdQtyBreak.Name = "grdQtyBreak"
        Me.grdQtyBreak.NextControl = Nothing
        Me.grdQtyBreak.PreviousControl = Nothing
        Me.grdQtyBreak.QueryObject = Nothing
        Me.grdQtyBreak.ReadOnly = False
        Me.grdQtyBreak.ShowTopRow = CType(0, Long)
        Me.grdQtyBreak.Size = New System.Drawing.Size(360, 227)
        Me.grdQtyBreak.TabIndex = 68
        Me.grdQtyBreak.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvQtyBreak})
        '
        'gdvQtyBreak
        '
        Me.gdvQtyBreak.AllowDetailRowResizing = True
        Me.gdvQtyBreak.DontAutoResizeGridConfig = False
        Me.gdvQtyBreak.GridControl = Me.grdQtyBreak
        Me.gdvQtyBreak.GridInit = Nothing
        Me.gdvQtyBreak.Name = "gdvQtyBreak"
        Me.gdvQtyBreak.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvQtyBreak.OptionsCustomization.AllowColumnMoving = False
        Me.gdvQtyBreak.OptionsCustomization.AllowFilter = False
        Me.gdvQtyBreak.OptionsCustomization.AllowGroup = False
        Me.gdvQtyBreak.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvQtyBreak.OptionsCustomization.AllowSort = False
        Me.gdvQtyBreak.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvQtyBreak.OptionsNavigation.UseTabKey = False
        Me.gdvQtyBreak.OptionsSelection.EnableAppearanceFocusedRow = False
        Me.gdvQtyBreak.OptionsSelection.MultiSelectMode = DevExpress.XtraGrid.Views.Grid.GridMultiSelectMode.CellSelect
        Me.gdvQtyBreak.OptionsView.ShowFilterPanelMode = DevExpress.XtraGrid.Views.Base.ShowFilterPanelMode.Never
        Me.gdvQtyBreak.OptionsView.ShowGroupPanel = False
        Me.gdvQtyBreak.OptionsView.ShowIndicator = False
        Me.gdvQtyBreak.ShowBackColourOnSelectedRows = False
        '
        'lblQtyBreak
        '
        Me.lblQtyBreak.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblQtyBreak.Appearance.Options.UseFont = True
        Me.lblQtyBreak.Appearance.Options.UseTextOptions = True
        Me.lblQtyBreak.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblQtyBreak.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblQtyBreak.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblQtyBreak.Image = Nothing
        Me.lblQtyBreak.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblQtyBreak.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblQtyBreak.Location = New System.Drawing.Point(11, 528)
        Me.lblQtyBreak.Name = "lblQtyBreak"
        Me.lblQtyBreak.Size = New System.Drawing.Size(182, 20)
        Me.lblQtyBreak.TabIndex = 61
        Me.lblQtyBreak.Text = "Quantity break"
        Me.lblQtyBreak.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblQtyBreak.Visible = False
        '
        'lblNotes
        '
        Me.lblNotes.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNotes.Appearance.Options.UseFont = True
        Me.lblNotes.Appearance.Options.UseTextOptions = True
        Me.lblNotes.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblNotes.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblNotes.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblNotes.Image = Nothing
        Me.lblNotes.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblNotes.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblNotes.Location = New System.Drawing.Point(14, 760)
        Me.lblNotes.Name = "lblNotes"
        Me.lblNotes.Size = New System.Drawing.Size(179, 26)
        Me.lblNotes.TabIndex = 59
        Me.lblNotes.Text = "Notes"
        Me.lblNotes.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtNotes
        '
        Me.txtNotes.HideSelection = True
        Me.txtNotes.Location = New System.Drawing.Point(201, 765)
        Me.txtNotes.MaxLength = 0
        Me.txtNotes.MinLength = 0
        Me.txtNotes.Multiline = True
        Me.txtNotes.Name = "txtNotes"
        Me.txtNotes.Properties.Appearance.Options.UseTextOptions = True
        Me.txtNotes.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtNotes.Required = False
        Me.txtNotes.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtNotes.Size = New System.Drawing.Size(360, 93)
        Me.txtNotes.TabIndex = 60
        Me.txtNotes.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtNotes.WordWrap = True
        '
        'chkRetain9
        '
        Me.chkRetain9.AutoCheck = True
        Me.chkRetain9.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRetain9.Location = New System.Drawing.Point(484, 336)
        Me.chkRetain9.Name = "chkRetain9"
        Me.chkRetain9.Properties.Appearance.Options.UseTextOptions = True
        Me.chkRetain9.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkRetain9.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain9.Properties.Caption = "Retain Value"
        Me.chkRetain9.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain9.Size = New System.Drawing.Size(120, 20)
        Me.chkRetain9.TabIndex = 39
        Me.chkRetain9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkRetain8
        '
        Me.chkRetain8.AutoCheck = True
        Me.chkRetain8.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRetain8.Location = New System.Drawing.Point(484, 310)
        Me.chkRetain8.Name = "chkRetain8"
        Me.chkRetain8.Properties.Appearance.Options.UseTextOptions = True
        Me.chkRetain8.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkRetain8.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain8.Properties.Caption = "Retain Value"
        Me.chkRetain8.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain8.Size = New System.Drawing.Size(120, 20)
        Me.chkRetain8.TabIndex = 35
        Me.chkRetain8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkRetain7
        '
        Me.chkRetain7.AutoCheck = True
        Me.chkRetain7.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRetain7.Location = New System.Drawing.Point(484, 284)
        Me.chkRetain7.Name = "chkRetain7"
        Me.chkRetain7.Properties.Appearance.Options.UseTextOptions = True
        Me.chkRetain7.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkRetain7.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain7.Properties.Caption = "Retain Value"
        Me.chkRetain7.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain7.Size = New System.Drawing.Size(120, 20)
        Me.chkRetain7.TabIndex = 31
        Me.chkRetain7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkRetain6
        '
        Me.chkRetain6.AutoCheck = True
        Me.chkRetain6.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRetain6.Location = New System.Drawing.Point(484, 258)
        Me.chkRetain6.Name = "chkRetain6"
        Me.chkRetain6.Properties.Appearance.Options.UseTextOptions = True
        Me.chkRetain6.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkRetain6.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain6.Properties.Caption = "Retain Value"
        Me.chkRetain6.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain6.Size = New System.Drawing.Size(120, 20)
        Me.chkRetain6.TabIndex = 27
        Me.chkRetain6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtPricingTable_7
        '
        Me.txtPricingTable_7.AlwaysExactMatch = False
        Me.txtPricingTable_7.BrowseButton = Nothing
        Me.txtPricingTable_7.BrowseButtonExist = True
        Me.txtPricingTable_7.Code = ""
        Me.txtPricingTable_7.Description = ""
        Me.txtPricingTable_7.DetailsObject = Nothing
        Me.txtPricingTable_7.DisableMoveToNextField = True
        Me.txtPricingTable_7.DoNotBrowseEmpty = False
        Me.txtPricingTable_7.EditValue = ""
        Me.txtPricingTable_7.HideSelection = True
        Me.txtPricingTable_7.ID = CType(0, Long)
        Me.txtPricingTable_7.ImageBrowseButton = Nothing
        Me.txtPricingTable_7.Location = New System.Drawing.Point(201, 282)
        Me.txtPricingTable_7.MaxLength = 20
        Me.txtPricingTable_7.MenuName = ""
        Me.txtPricingTable_7.MinLength = 0
        Me.txtPricingTable_7.Mode = LANTAVIA_DX_Controls.DisplayMode.ReadOnly
        Me.txtPricingTable_7.Name = "txtPricingTable_7"
        Me.txtPricingTable_7.NumericValue = CType(0R, Double)
        Me.txtPricingTable_7.ParamName = ""
        Me.txtPricingTable_7.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtPricingTable_7.Properties.Appearance.Options.UseTextOptions = True
        Me.txtPricingTable_7.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtPricingTable_7.Properties.MaxLength = 20
        Me.txtPricingTable_7.Required = False
        Me.txtPricingTable_7.SearchField1Value = ""
        Me.txtPricingTable_7.SearchField2Value = ""
        Me.txtPricingTable_7.ShortcutsEnabled = True
        Me.txtPricingTable_7.ShowButtonTooltip = False
        Me.txtPricingTable_7.Size = New System.Drawing.Size(241, 20)
        Me.txtPricingTable_7.SuppressLookup = False
        Me.txtPricingTable_7.TabIndex = 29
        Me.txtPricingTable_7.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtPricingTable_7.Visible = False
        '
        'txtPricingTable_8
        '
        Me.txtPricingTable_8.AlwaysExactMatch = False
        Me.txtPricingTable_8.BrowseButton = Nothing
        Me.txtPricingTable_8.BrowseButtonExist = True
        Me.txtPricingTable_8.Code = ""
        Me.txtPricingTable_8.Description = ""
        Me.txtPricingTable_8.DetailsObject = Nothing
        Me.txtPricingTable_8.DisableMoveToNextField = True
        Me.txtPricingTable_8.DoNotBrowseEmpty = False
        Me.txtPricingTable_8.EditValue = ""
        Me.txtPricingTable_8.HideSelection = True
        Me.txtPricingTable_8.ID = CType(0, Long)
        Me.txtPricingTable_8.ImageBrowseButton = Nothing
        Me.txtPricingTable_8.Location = New System.Drawing.Point(201, 308)
        Me.txtPricingTable_8.MaxLength = 20
        Me.txtPricingTable_8.MenuName = ""
        Me.txtPricingTable_8.MinLength = 0
        Me.txtPricingTable_8.Mode = LANTAVIA_DX_Controls.DisplayMode.ReadOnly
        Me.txtPricingTable_8.Name = "txtPricingTable_8"
        Me.txtPricingTable_8.NumericValue = CType(0R, Double)
        Me.txtPricingTable_8.ParamName = ""
        Me.txtPricingTable_8.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtPricingTable_8.Properties.Appearance.Options.UseTextOptions = True
        Me.txtPricingTable_8.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtPricingTable_8.Properties.MaxLength = 20
        Me.txtPricingTable_8.Required = False
        Me.txtPricingTable_8.SearchField1Value = ""
        Me.txtPricingTable_8.SearchField2Value = ""
        Me.txtPricingTable_8.ShortcutsEnabled = True
        Me.txtPricingTable_8.ShowButtonTooltip = False
        Me.txtPricingTable_8.Size = New System.Drawing.Size(241, 20)
        Me.txtPricingTable_8.SuppressLookup = False
        Me.txtPricingTable_8.TabIndex = 33
        Me.txtPricingTable_8.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtPricingTable_8.Visible = False
        '
        'txtPricingTable_9
        '
        Me.txtPricingTable_9.AlwaysExactMatch = False
        Me.txtPricingTable_9.BrowseButton = Nothing
        Me.txtPricingTable_9.BrowseButtonExist = True
        Me.txtPricingTable_9.Code = ""
        Me.txtPricingTable_9.Description = ""
        Me.txtPricingTable_9.DetailsObject = Nothing
        Me.txtPricingTable_9.DisableMoveToNextField = True
        Me.txtPricingTable_9.DoNotBrowseEmpty = False
        Me.txtPricingTable_9.EditValue = ""
        Me.txtPricingTable_9.HideSelection = True
        Me.txtPricingTable_9.ID = CType(0, Long)
        Me.txtPricingTable_9.ImageBrowseButton = Nothing
        Me.txtPricingTable_9.Location = New System.Drawing.Point(201, 334)
        Me.txtPricingTable_9.MaxLength = 20
        Me.txtPricingTable_9.MenuName = ""
        Me.txtPricingTable_9.MinLength = 0
        Me.txtPricingTable_9.Mode = LANTAVIA_DX_Controls.DisplayMode.ReadOnly
        Me.txtPricingTable_9.Name = "txtPricingTable_9"
        Me.txtPricingTable_9.NumericValue = CType(0R, Double)
        Me.txtPricingTable_9.ParamName = ""
        Me.txtPricingTable_9.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtPricingTable_9.Properties.Appearance.Options.UseTextOptions = True
        Me.txtPricingTable_9.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtPricingTable_9.Properties.MaxLength = 20
        Me.txtPricingTable_9.Required = False
        Me.txtPricingTable_9.SearchField1Value = ""
        Me.txtPricingTable_9.SearchField2Value = ""
        Me.txtPricingTable_9.ShortcutsEnabled = True
        Me.txtPricingTable_9.ShowButtonTooltip = False
        Me.txtPricingTable_9.Size = New System.Drawing.Size(241, 20)
        Me.txtPricingTable_9.SuppressLookup = False
        Me.txtPricingTable_9.TabIndex = 37
        Me.txtPricingTable_9.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtPricingTable_9.Visible = False
        '
        'txtPricingTable_6
        '
        Me.txtPricingTable_6.AlwaysExactMatch = False
        Me.txtPricingTable_6.BrowseButton = Nothing
        Me.txtPricingTable_6.BrowseButtonExist = True
        Me.txtPricingTable_6.Code = ""
        Me.txtPricingTable_6.Description = ""
        Me.txtPricingTable_6.DetailsObject = Nothing
        Me.txtPricingTable_6.DisableMoveToNextField = True
        Me.txtPricingTable_6.DoNotBrowseEmpty = False
        Me.txtPricingTable_6.EditValue = ""
        Me.txtPricingTable_6.HideSelection = True
        Me.txtPricingTable_6.ID = CType(0, Long)
        Me.txtPricingTable_6.ImageBrowseButton = Nothing
        Me.txtPricingTable_6.Location = New System.Drawing.Point(201, 256)
        Me.txtPricingTable_6.MaxLength = 20
        Me.txtPricingTable_6.MenuName = ""
        Me.txtPricingTable_6.MinLength = 0
        Me.txtPricingTable_6.Mode = LANTAVIA_DX_Controls.DisplayMode.ReadOnly
        Me.txtPricingTable_6.Name = "txtPricingTable_6"
        Me.txtPricingTable_6.NumericValue = CType(0R, Double)
        Me.txtPricingTable_6.ParamName = ""
        Me.txtPricingTable_6.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtPricingTable_6.Properties.Appearance.Options.UseTextOptions = True
        Me.txtPricingTable_6.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtPricingTable_6.Properties.MaxLength = 20
        Me.txtPricingTable_6.Required = False
        Me.txtPricingTable_6.SearchField1Value = ""
        Me.txtPricingTable_6.SearchField2Value = ""
        Me.txtPricingTable_6.ShortcutsEnabled = True
        Me.txtPricingTable_6.ShowButtonTooltip = False
        Me.txtPricingTable_6.Size = New System.Drawing.Size(241, 20)
        Me.txtPricingTable_6.SuppressLookup = False
        Me.txtPricingTable_6.TabIndex = 25
        Me.txtPricingTable_6.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtPricingTable_6.Visible = False
        '
        'btnPricingTable_9
        '
        Me.btnPricingTable_9.Appearance.Options.UseTextOptions = True
        Me.btnPricingTable_9.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnPricingTable_9.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnPricingTable_9.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPricingTable_9.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnPricingTable_9.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnPricingTable_9.Location = New System.Drawing.Point(451, 334)
        Me.btnPricingTable_9.Name = "btnPricingTable_9"
        Me.btnPricingTable_9.Size = New System.Drawing.Size(24, 21)
        Me.btnPricingTable_9.TabIndex = 38
        Me.btnPricingTable_9.Text = "..."
        Me.btnPricingTable_9.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnPricingTable_9.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnPricingTable_9.Visible = False
        '
        'lblPricingTable_8
        '
        Me.lblPricingTable_8.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPricingTable_8.Appearance.Options.UseFont = True
        Me.lblPricingTable_8.Appearance.Options.UseTextOptions = True
        Me.lblPricingTable_8.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblPricingTable_8.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblPricingTable_8.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblPricingTable_8.Image = Nothing
        Me.lblPricingTable_8.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPricingTable_8.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblPricingTable_8.Location = New System.Drawing.Point(8, 308)
        Me.lblPricingTable_8.Name = "lblPricingTable_8"
        Me.lblPricingTable_8.Size = New System.Drawing.Size(185, 20)
        Me.lblPricingTable_8.TabIndex = 32
        Me.lblPricingTable_8.Text = "Pricing Table 8"
        Me.lblPricingTable_8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblPricingTable_8.Visible = False
        '
        'btnPricingTable_6
        '
        Me.btnPricingTable_6.Appearance.Options.UseTextOptions = True
        Me.btnPricingTable_6.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnPricingTable_6.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnPricingTable_6.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPricingTable_6.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnPricingTable_6.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnPricingTable_6.Location = New System.Drawing.Point(451, 256)
        Me.btnPricingTable_6.Name = "btnPricingTable_6"
        Me.btnPricingTable_6.Size = New System.Drawing.Size(24, 22)
        Me.btnPricingTable_6.TabIndex = 26
        Me.btnPricingTable_6.Text = "..."
        Me.btnPricingTable_6.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnPricingTable_6.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnPricingTable_6.Visible = False
        '
        'btnPricingTable_8
        '
        Me.btnPricingTable_8.Appearance.Options.UseTextOptions = True
        Me.btnPricingTable_8.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnPricingTable_8.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnPricingTable_8.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPricingTable_8.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnPricingTable_8.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnPricingTable_8.Location = New System.Drawing.Point(451, 308)
        Me.btnPricingTable_8.Name = "btnPricingTable_8"
        Me.btnPricingTable_8.Size = New System.Drawing.Size(24, 22)
        Me.btnPricingTable_8.TabIndex = 34
        Me.btnPricingTable_8.Text = "..."
        Me.btnPricingTable_8.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnPricingTable_8.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnPricingTable_8.Visible = False
        '
        'lblPricingTable_7
        '
        Me.lblPricingTable_7.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPricingTable_7.Appearance.Options.UseFont = True
        Me.lblPricingTable_7.Appearance.Options.UseTextOptions = True
        Me.lblPricingTable_7.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblPricingTable_7.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblPricingTable_7.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblPricingTable_7.Image = Nothing
        Me.lblPricingTable_7.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPricingTable_7.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblPricingTable_7.Location = New System.Drawing.Point(8, 282)
        Me.lblPricingTable_7.Name = "lblPricingTable_7"
        Me.lblPricingTable_7.Size = New System.Drawing.Size(185, 20)
        Me.lblPricingTable_7.TabIndex = 28
        Me.lblPricingTable_7.Text = "Pricing Table 7"
        Me.lblPricingTable_7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblPricingTable_7.Visible = False
        '
        'lblPricingTable_9
        '
        Me.lblPricingTable_9.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPricingTable_9.Appearance.Options.UseFont = True
        Me.lblPricingTable_9.Appearance.Options.UseTextOptions = True
        Me.lblPricingTable_9.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblPricingTable_9.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblPricingTable_9.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblPricingTable_9.Image = Nothing
        Me.lblPricingTable_9.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPricingTable_9.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblPricingTable_9.Location = New System.Drawing.Point(8, 334)
        Me.lblPricingTable_9.Name = "lblPricingTable_9"
        Me.lblPricingTable_9.Size = New System.Drawing.Size(185, 20)
        Me.lblPricingTable_9.TabIndex = 36
        Me.lblPricingTable_9.Text = "Pricing Table 9"
        Me.lblPricingTable_9.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblPricingTable_9.Visible = False
        '
        'btnPricingTable_7
        '
        Me.btnPricingTable_7.Appearance.Options.UseTextOptions = True
        Me.btnPricingTable_7.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnPricingTable_7.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnPricingTable_7.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPricingTable_7.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnPricingTable_7.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnPricingTable_7.Location = New System.Drawing.Point(451, 282)
        Me.btnPricingTable_7.Name = "btnPricingTable_7"
        Me.btnPricingTable_7.Size = New System.Drawing.Size(24, 22)
        Me.btnPricingTable_7.TabIndex = 30
        Me.btnPricingTable_7.Text = "..."
        Me.btnPricingTable_7.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnPricingTable_7.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnPricingTable_7.Visible = False
        '
        'lblPricingTable_6
        '
        Me.lblPricingTable_6.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPricingTable_6.Appearance.Options.UseFont = True
        Me.lblPricingTable_6.Appearance.Options.UseTextOptions = True
        Me.lblPricingTable_6.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblPricingTable_6.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblPricingTable_6.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblPricingTable_6.Image = Nothing
        Me.lblPricingTable_6.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPricingTable_6.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblPricingTable_6.Location = New System.Drawing.Point(8, 256)
        Me.lblPricingTable_6.Name = "lblPricingTable_6"
        Me.lblPricingTable_6.Size = New System.Drawing.Size(185, 20)
        Me.lblPricingTable_6.TabIndex = 24
        Me.lblPricingTable_6.Text = "Pricing Table 6"
        Me.lblPricingTable_6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblPricingTable_6.Visible = False
        '
        'chkRetainReviewDate
        '
        Me.chkRetainReviewDate.AutoCheck = True
        Me.chkRetainReviewDate.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRetainReviewDate.Location = New System.Drawing.Point(484, 102)
        Me.chkRetainReviewDate.Name = "chkRetainReviewDate"
        Me.chkRetainReviewDate.Properties.Appearance.Options.UseTextOptions = True
        Me.chkRetainReviewDate.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkRetainReviewDate.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetainReviewDate.Properties.Caption = "Retain Value"
        Me.chkRetainReviewDate.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetainReviewDate.Size = New System.Drawing.Size(120, 20)
        Me.chkRetainReviewDate.TabIndex = 52
        Me.chkRetainReviewDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'dtpReviewDate
        '
        Me.dtpReviewDate.Checked = False
        Me.dtpReviewDate.CustomFormat = "ddd, dd MMM yyyy"
        Me.dtpReviewDate.EditValue = Nothing
        Me.dtpReviewDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpReviewDate.Location = New System.Drawing.Point(201, 100)
        Me.dtpReviewDate.MaxDate = New Date(9999, 12, 31, 23, 59, 59, 999)
        Me.dtpReviewDate.Name = "dtpReviewDate"
        Me.dtpReviewDate.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.dtpReviewDate.Properties.CalendarTimeProperties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.dtpReviewDate.Properties.Mask.EditMask = "ddd, dd MMM yyyy"
        Me.dtpReviewDate.Properties.Mask.UseMaskAsDisplayFormat = True
        Me.dtpReviewDate.Properties.MaxValue = New Date(9999, 12, 31, 23, 59, 59, 999)
        Me.dtpReviewDate.Size = New System.Drawing.Size(241, 20)
        Me.dtpReviewDate.TabIndex = 50
        '
        'lblReviewDate
        '
        Me.lblReviewDate.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblReviewDate.Appearance.Options.UseFont = True
        Me.lblReviewDate.Appearance.Options.UseTextOptions = True
        Me.lblReviewDate.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblReviewDate.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblReviewDate.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblReviewDate.Image = Nothing
        Me.lblReviewDate.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblReviewDate.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblReviewDate.Location = New System.Drawing.Point(81, 100)
        Me.lblReviewDate.Name = "lblReviewDate"
        Me.lblReviewDate.Size = New System.Drawing.Size(112, 20)
        Me.lblReviewDate.TabIndex = 49
        Me.lblReviewDate.Text = "Review Date"
        Me.lblReviewDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkRetainEndDate
        '
        Me.chkRetainEndDate.AutoCheck = True
        Me.chkRetainEndDate.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRetainEndDate.Location = New System.Drawing.Point(484, 78)
        Me.chkRetainEndDate.Name = "chkRetainEndDate"
        Me.chkRetainEndDate.Properties.Appearance.Options.UseTextOptions = True
        Me.chkRetainEndDate.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkRetainEndDate.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetainEndDate.Properties.Caption = "Retain Value"
        Me.chkRetainEndDate.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetainEndDate.Size = New System.Drawing.Size(120, 20)
        Me.chkRetainEndDate.TabIndex = 48
        Me.chkRetainEndDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRetainEndDate.Visible = False
        '
        'dtpEndDate
        '
        Me.dtpEndDate.Checked = False
        Me.dtpEndDate.CustomFormat = "ddd, dd MMM yyyy"
        Me.dtpEndDate.EditValue = Nothing
        Me.dtpEndDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEndDate.Location = New System.Drawing.Point(201, 75)
        Me.dtpEndDate.MaxDate = New Date(9999, 12, 31, 23, 59, 59, 999)
        Me.dtpEndDate.Name = "dtpEndDate"
        Me.dtpEndDate.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.dtpEndDate.Properties.CalendarTimeProperties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.dtpEndDate.Properties.Mask.EditMask = "ddd, dd MMM yyyy"
        Me.dtpEndDate.Properties.Mask.UseMaskAsDisplayFormat = True
        Me.dtpEndDate.Properties.MaxValue = New Date(9999, 12, 31, 23, 59, 59, 999)
        Me.dtpEndDate.Size = New System.Drawing.Size(241, 20)
        Me.dtpEndDate.TabIndex = 46
        Me.dtpEndDate.Visible = False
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
        Me.lblEndDate.Location = New System.Drawing.Point(81, 75)
        Me.lblEndDate.Name = "lblEndDate"
        Me.lblEndDate.Size = New System.Drawing.Size(112, 20)
        Me.lblEndDate.TabIndex = 45
        Me.lblEndDate.Text = "End Date"
        Me.lblEndDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblEndDate.Visible = False
        '
        'chkRetain5
        '
        Me.chkRetain5.AutoCheck = True
        Me.chkRetain5.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRetain5.Location = New System.Drawing.Point(484, 232)
        Me.chkRetain5.Name = "chkRetain5"
        Me.chkRetain5.Properties.Appearance.Options.UseTextOptions = True
        Me.chkRetain5.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkRetain5.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain5.Properties.Caption = "Retain Value"
        Me.chkRetain5.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain5.Size = New System.Drawing.Size(120, 20)
        Me.chkRetain5.TabIndex = 23
        Me.chkRetain5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkRetain4
        '
        Me.chkRetain4.AutoCheck = True
        Me.chkRetain4.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRetain4.Location = New System.Drawing.Point(484, 206)
        Me.chkRetain4.Name = "chkRetain4"
        Me.chkRetain4.Properties.Appearance.Options.UseTextOptions = True
        Me.chkRetain4.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkRetain4.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain4.Properties.Caption = "Retain Value"
        Me.chkRetain4.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain4.Size = New System.Drawing.Size(120, 20)
        Me.chkRetain4.TabIndex = 19
        Me.chkRetain4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkRetain3
        '
        Me.chkRetain3.AutoCheck = True
        Me.chkRetain3.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRetain3.Location = New System.Drawing.Point(484, 180)
        Me.chkRetain3.Name = "chkRetain3"
        Me.chkRetain3.Properties.Appearance.Options.UseTextOptions = True
        Me.chkRetain3.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkRetain3.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain3.Properties.Caption = "Retain Value"
        Me.chkRetain3.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain3.Size = New System.Drawing.Size(120, 20)
        Me.chkRetain3.TabIndex = 15
        Me.chkRetain3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkRetain2
        '
        Me.chkRetain2.AutoCheck = True
        Me.chkRetain2.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRetain2.Location = New System.Drawing.Point(484, 152)
        Me.chkRetain2.Name = "chkRetain2"
        Me.chkRetain2.Properties.Appearance.Options.UseTextOptions = True
        Me.chkRetain2.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkRetain2.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain2.Properties.Caption = "Retain Value"
        Me.chkRetain2.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain2.Size = New System.Drawing.Size(120, 20)
        Me.chkRetain2.TabIndex = 11
        Me.chkRetain2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkRetain1
        '
        Me.chkRetain1.AutoCheck = True
        Me.chkRetain1.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRetain1.Location = New System.Drawing.Point(484, 128)
        Me.chkRetain1.Name = "chkRetain1"
        Me.chkRetain1.Properties.Appearance.Options.UseTextOptions = True
        Me.chkRetain1.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkRetain1.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain1.Properties.Caption = "Retain Value"
        Me.chkRetain1.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetain1.Size = New System.Drawing.Size(120, 20)
        Me.chkRetain1.TabIndex = 7
        Me.chkRetain1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblMinimumValue
        '
        Me.lblMinimumValue.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMinimumValue.Appearance.Options.UseFont = True
        Me.lblMinimumValue.Appearance.Options.UseTextOptions = True
        Me.lblMinimumValue.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblMinimumValue.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblMinimumValue.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblMinimumValue.Image = Nothing
        Me.lblMinimumValue.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblMinimumValue.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblMinimumValue.Location = New System.Drawing.Point(89, 473)
        Me.lblMinimumValue.Name = "lblMinimumValue"
        Me.lblMinimumValue.Size = New System.Drawing.Size(104, 20)
        Me.lblMinimumValue.TabIndex = 55
        Me.lblMinimumValue.Text = "Minimum Value"
        Me.lblMinimumValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseEffectiveDate
        '
        Me.btnBrowseEffectiveDate.Appearance.Options.UseTextOptions = True
        Me.btnBrowseEffectiveDate.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnBrowseEffectiveDate.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnBrowseEffectiveDate.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseEffectiveDate.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnBrowseEffectiveDate.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnBrowseEffectiveDate.Location = New System.Drawing.Point(451, 52)
        Me.btnBrowseEffectiveDate.Name = "btnBrowseEffectiveDate"
        Me.btnBrowseEffectiveDate.Size = New System.Drawing.Size(24, 21)
        Me.btnBrowseEffectiveDate.TabIndex = 43
        Me.btnBrowseEffectiveDate.Text = "..."
        Me.btnBrowseEffectiveDate.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowseEffectiveDate.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnBrowseEffectiveDate.Visible = False
        '
        'txtPricingTable_3
        '
        Me.txtPricingTable_3.AlwaysExactMatch = False
        Me.txtPricingTable_3.BrowseButton = Nothing
        Me.txtPricingTable_3.BrowseButtonExist = True
        Me.txtPricingTable_3.Code = ""
        Me.txtPricingTable_3.Description = ""
        Me.txtPricingTable_3.DetailsObject = Nothing
        Me.txtPricingTable_3.DisableMoveToNextField = True
        Me.txtPricingTable_3.DoNotBrowseEmpty = False
        Me.txtPricingTable_3.EditValue = ""
        Me.txtPricingTable_3.HideSelection = True
        Me.txtPricingTable_3.ID = CType(0, Long)
        Me.txtPricingTable_3.ImageBrowseButton = Nothing
        Me.txtPricingTable_3.Location = New System.Drawing.Point(201, 178)
        Me.txtPricingTable_3.MaxLength = 20
        Me.txtPricingTable_3.MenuName = ""
        Me.txtPricingTable_3.MinLength = 0
        Me.txtPricingTable_3.Mode = LANTAVIA_DX_Controls.DisplayMode.ReadOnly
        Me.txtPricingTable_3.Name = "txtPricingTable_3"
        Me.txtPricingTable_3.NumericValue = CType(0R, Double)
        Me.txtPricingTable_3.ParamName = ""
        Me.txtPricingTable_3.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtPricingTable_3.Properties.Appearance.Options.UseTextOptions = True
        Me.txtPricingTable_3.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtPricingTable_3.Properties.MaxLength = 20
        Me.txtPricingTable_3.Required = False
        Me.txtPricingTable_3.SearchField1Value = ""
        Me.txtPricingTable_3.SearchField2Value = ""
        Me.txtPricingTable_3.ShortcutsEnabled = True
        Me.txtPricingTable_3.ShowButtonTooltip = False
        Me.txtPricingTable_3.Size = New System.Drawing.Size(241, 20)
        Me.txtPricingTable_3.SuppressLookup = False
        Me.txtPricingTable_3.TabIndex = 13
        Me.txtPricingTable_3.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtPricingTable_3.Visible = False
        '
        'txtPricingTable_4
        '
        Me.txtPricingTable_4.AlwaysExactMatch = False
        Me.txtPricingTable_4.BrowseButton = Nothing
        Me.txtPricingTable_4.BrowseButtonExist = True
        Me.txtPricingTable_4.Code = ""
        Me.txtPricingTable_4.Description = ""
        Me.txtPricingTable_4.DetailsObject = Nothing
        Me.txtPricingTable_4.DisableMoveToNextField = True
        Me.txtPricingTable_4.DoNotBrowseEmpty = False
        Me.txtPricingTable_4.EditValue = ""
        Me.txtPricingTable_4.HideSelection = True
        Me.txtPricingTable_4.ID = CType(0, Long)
        Me.txtPricingTable_4.ImageBrowseButton = Nothing
        Me.txtPricingTable_4.Location = New System.Drawing.Point(201, 204)
        Me.txtPricingTable_4.MaxLength = 20
        Me.txtPricingTable_4.MenuName = ""
        Me.txtPricingTable_4.MinLength = 0
        Me.txtPricingTable_4.Mode = LANTAVIA_DX_Controls.DisplayMode.ReadOnly
        Me.txtPricingTable_4.Name = "txtPricingTable_4"
        Me.txtPricingTable_4.NumericValue = CType(0R, Double)
        Me.txtPricingTable_4.ParamName = ""
        Me.txtPricingTable_4.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtPricingTable_4.Properties.Appearance.Options.UseTextOptions = True
        Me.txtPricingTable_4.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtPricingTable_4.Properties.MaxLength = 20
        Me.txtPricingTable_4.Required = False
        Me.txtPricingTable_4.SearchField1Value = ""
        Me.txtPricingTable_4.SearchField2Value = ""
        Me.txtPricingTable_4.ShortcutsEnabled = True
        Me.txtPricingTable_4.ShowButtonTooltip = False
        Me.txtPricingTable_4.Size = New System.Drawing.Size(241, 20)
        Me.txtPricingTable_4.SuppressLookup = False
        Me.txtPricingTable_4.TabIndex = 17
        Me.txtPricingTable_4.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtPricingTable_4.Visible = False
        '
        'txtPricingTable_5
        '
        Me.txtPricingTable_5.AlwaysExactMatch = False
        Me.txtPricingTable_5.BrowseButton = Nothing
        Me.txtPricingTable_5.BrowseButtonExist = True
        Me.txtPricingTable_5.Code = ""
        Me.txtPricingTable_5.Description = ""
        Me.txtPricingTable_5.DetailsObject = Nothing
        Me.txtPricingTable_5.DisableMoveToNextField = True
        Me.txtPricingTable_5.DoNotBrowseEmpty = False
        Me.txtPricingTable_5.EditValue = ""
        Me.txtPricingTable_5.HideSelection = True
        Me.txtPricingTable_5.ID = CType(0, Long)
        Me.txtPricingTable_5.ImageBrowseButton = Nothing
        Me.txtPricingTable_5.Location = New System.Drawing.Point(201, 229)
        Me.txtPricingTable_5.MaxLength = 20
        Me.txtPricingTable_5.MenuName = ""
        Me.txtPricingTable_5.MinLength = 0
        Me.txtPricingTable_5.Mode = LANTAVIA_DX_Controls.DisplayMode.ReadOnly
        Me.txtPricingTable_5.Name = "txtPricingTable_5"
        Me.txtPricingTable_5.NumericValue = CType(0R, Double)
        Me.txtPricingTable_5.ParamName = ""
        Me.txtPricingTable_5.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtPricingTable_5.Properties.Appearance.Options.UseTextOptions = True
        Me.txtPricingTable_5.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtPricingTable_5.Properties.MaxLength = 20
        Me.txtPricingTable_5.Required = False
        Me.txtPricingTable_5.SearchField1Value = ""
        Me.txtPricingTable_5.SearchField2Value = ""
        Me.txtPricingTable_5.ShortcutsEnabled = True
        Me.txtPricingTable_5.ShowButtonTooltip = False
        Me.txtPricingTable_5.Size = New System.Drawing.Size(241, 20)
        Me.txtPricingTable_5.SuppressLookup = False
        Me.txtPricingTable_5.TabIndex = 21
        Me.txtPricingTable_5.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtPricingTable_5.Visible = False
        '
        'txtPricingTable_2
        '
        Me.txtPricingTable_2.AlwaysExactMatch = False
        Me.txtPricingTable_2.BrowseButton = Nothing
        Me.txtPricingTable_2.BrowseButtonExist = True
        Me.txtPricingTable_2.Code = ""
        Me.txtPricingTable_2.Description = ""
        Me.txtPricingTable_2.DetailsObject = Nothing
        Me.txtPricingTable_2.DisableMoveToNextField = True
        Me.txtPricingTable_2.DoNotBrowseEmpty = False
        Me.txtPricingTable_2.EditValue = ""
        Me.txtPricingTable_2.HideSelection = True
        Me.txtPricingTable_2.ID = CType(0, Long)
        Me.txtPricingTable_2.ImageBrowseButton = Nothing
        Me.txtPricingTable_2.Location = New System.Drawing.Point(201, 152)
        Me.txtPricingTable_2.MaxLength = 20
        Me.txtPricingTable_2.MenuName = ""
        Me.txtPricingTable_2.MinLength = 0
        Me.txtPricingTable_2.Mode = LANTAVIA_DX_Controls.DisplayMode.ReadOnly
        Me.txtPricingTable_2.Name = "txtPricingTable_2"
        Me.txtPricingTable_2.NumericValue = CType(0R, Double)
        Me.txtPricingTable_2.ParamName = ""
        Me.txtPricingTable_2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtPricingTable_2.Properties.Appearance.Options.UseTextOptions = True
        Me.txtPricingTable_2.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtPricingTable_2.Properties.MaxLength = 20
        Me.txtPricingTable_2.Required = False
        Me.txtPricingTable_2.SearchField1Value = ""
        Me.txtPricingTable_2.SearchField2Value = ""
        Me.txtPricingTable_2.ShortcutsEnabled = True
        Me.txtPricingTable_2.ShowButtonTooltip = False
        Me.txtPricingTable_2.Size = New System.Drawing.Size(241, 20)
        Me.txtPricingTable_2.SuppressLookup = False
        Me.txtPricingTable_2.TabIndex = 9
        Me.txtPricingTable_2.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtPricingTable_2.Visible = False
        '
        'txtPricingTable_1
        '
        Me.txtPricingTable_1.AlwaysExactMatch = False
        Me.txtPricingTable_1.BrowseButton = Nothing
        Me.txtPricingTable_1.BrowseButtonExist = True
        Me.txtPricingTable_1.Code = ""
        Me.txtPricingTable_1.Description = ""
        Me.txtPricingTable_1.DetailsObject = Nothing
        Me.txtPricingTable_1.DisableMoveToNextField = True
        Me.txtPricingTable_1.DoNotBrowseEmpty = False
        Me.txtPricingTable_1.EditValue = ""
        Me.txtPricingTable_1.HideSelection = True
        Me.txtPricingTable_1.ID = CType(0, Long)
        Me.txtPricingTable_1.ImageBrowseButton = Nothing
        Me.txtPricingTable_1.Location = New System.Drawing.Point(201, 126)
        Me.txtPricingTable_1.MaxLength = 20
        Me.txtPricingTable_1.MenuName = "mnudebtor_listbox"
        Me.txtPricingTable_1.MinLength = 0
        Me.txtPricingTable_1.Mode = LANTAVIA_DX_Controls.DisplayMode.ReadOnly
        Me.txtPricingTable_1.Name = "txtPricingTable_1"
        Me.txtPricingTable_1.NumericValue = CType(0R, Double)
        Me.txtPricingTable_1.ParamName = ""
        Me.txtPricingTable_1.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtPricingTable_1.Properties.Appearance.Options.UseTextOptions = True
        Me.txtPricingTable_1.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtPricingTable_1.Properties.MaxLength = 20
        Me.txtPricingTable_1.Required = False
        Me.txtPricingTable_1.SearchField1Value = ""
        Me.txtPricingTable_1.SearchField2Value = ""
        Me.txtPricingTable_1.ShortcutsEnabled = True
        Me.txtPricingTable_1.ShowButtonTooltip = False
        Me.txtPricingTable_1.Size = New System.Drawing.Size(241, 20)
        Me.txtPricingTable_1.SuppressLookup = False
        Me.txtPricingTable_1.TabIndex = 5
        Me.txtPricingTable_1.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'txtPricingCode
        '
        Me.txtPricingCode.AlwaysExactMatch = False
        Me.txtPricingCode.BrowseButton = Nothing
        Me.txtPricingCode.BrowseButtonExist = True
        Me.txtPricingCode.Code = ""
        Me.txtPricingCode.Description = ""
        Me.txtPricingCode.DetailsObject = Nothing
        Me.txtPricingCode.DisableMoveToNextField = False
        Me.txtPricingCode.DoNotBrowseEmpty = False
        Me.txtPricingCode.EditValue = ""
        Me.txtPricingCode.HideSelection = True
        Me.txtPricingCode.ID = CType(0, Long)
        Me.txtPricingCode.ImageBrowseButton = Nothing
        Me.txtPricingCode.Location = New System.Drawing.Point(201, 26)
        Me.txtPricingCode.MaxLength = 20
        Me.txtPricingCode.MenuName = ""
        Me.txtPricingCode.MinLength = 0
        Me.txtPricingCode.Mode = LANTAVIA_DX_Controls.DisplayMode.ReadOnly
        Me.txtPricingCode.Name = "txtPricingCode"
        Me.txtPricingCode.NumericValue = CType(0R, Double)
        Me.txtPricingCode.ParamName = "PRICING_CODE"
        Me.txtPricingCode.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtPricingCode.Properties.Appearance.Options.UseTextOptions = True
        Me.txtPricingCode.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtPricingCode.Properties.MaxLength = 20
        Me.txtPricingCode.Required = False
        Me.txtPricingCode.SearchField1Value = ""
        Me.txtPricingCode.SearchField2Value = ""
        Me.txtPricingCode.ShortcutsEnabled = True
        Me.txtPricingCode.ShowButtonTooltip = False
        Me.txtPricingCode.Size = New System.Drawing.Size(241, 20)
        Me.txtPricingCode.SuppressLookup = False
        Me.txtPricingCode.TabIndex = 1
        Me.txtPricingCode.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'dtpEffectiveDate
        '
        Me.dtpEffectiveDate.Checked = False
        Me.dtpEffectiveDate.CustomFormat = "ddd, dd MMM yyyy"
        Me.dtpEffectiveDate.EditValue = Nothing
        Me.dtpEffectiveDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEffectiveDate.Location = New System.Drawing.Point(201, 52)
        Me.dtpEffectiveDate.MaxDate = New Date(9999, 12, 31, 23, 59, 59, 999)
        Me.dtpEffectiveDate.Name = "dtpEffectiveDate"
        Me.dtpEffectiveDate.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.dtpEffectiveDate.Properties.CalendarTimeProperties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.dtpEffectiveDate.Properties.Mask.EditMask = "ddd, dd MMM yyyy"
        Me.dtpEffectiveDate.Properties.Mask.UseMaskAsDisplayFormat = True
        Me.dtpEffectiveDate.Properties.MaxValue = New Date(9999, 12, 31, 23, 59, 59, 999)
        Me.dtpEffectiveDate.Size = New System.Drawing.Size(241, 20)
        Me.dtpEffectiveDate.TabIndex = 41
        '
        'btnPricingTable_5
        '
        Me.btnPricingTable_5.Appearance.Options.UseTextOptions = True
        Me.btnPricingTable_5.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnPricingTable_5.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnPricingTable_5.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPricingTable_5.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnPricingTable_5.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnPricingTable_5.Location = New System.Drawing.Point(451, 229)
        Me.btnPricingTable_5.Name = "btnPricingTable_5"
        Me.btnPricingTable_5.Size = New System.Drawing.Size(24, 22)
        Me.btnPricingTable_5.TabIndex = 22
        Me.btnPricingTable_5.Text = "..."
        Me.btnPricingTable_5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnPricingTable_5.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnPricingTable_5.Visible = False
        '
        'lblPricingTable_4
        '
        Me.lblPricingTable_4.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPricingTable_4.Appearance.Options.UseFont = True
        Me.lblPricingTable_4.Appearance.Options.UseTextOptions = True
        Me.lblPricingTable_4.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblPricingTable_4.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblPricingTable_4.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblPricingTable_4.Image = Nothing
        Me.lblPricingTable_4.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPricingTable_4.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblPricingTable_4.Location = New System.Drawing.Point(8, 204)
        Me.lblPricingTable_4.Name = "lblPricingTable_4"
        Me.lblPricingTable_4.Size = New System.Drawing.Size(185, 20)
        Me.lblPricingTable_4.TabIndex = 16
        Me.lblPricingTable_4.Text = "Pricing Table 4"
        Me.lblPricingTable_4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblPricingTable_4.Visible = False
        '
        'btnPricingTable_2
        '
        Me.btnPricingTable_2.Appearance.Options.UseTextOptions = True
        Me.btnPricingTable_2.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnPricingTable_2.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnPricingTable_2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPricingTable_2.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnPricingTable_2.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnPricingTable_2.Location = New System.Drawing.Point(451, 152)
        Me.btnPricingTable_2.Name = "btnPricingTable_2"
        Me.btnPricingTable_2.Size = New System.Drawing.Size(24, 21)
        Me.btnPricingTable_2.TabIndex = 10
        Me.btnPricingTable_2.Text = "..."
        Me.btnPricingTable_2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnPricingTable_2.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnPricingTable_2.Visible = False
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
        Me.lblEffectiveDate.Location = New System.Drawing.Point(81, 52)
        Me.lblEffectiveDate.Name = "lblEffectiveDate"
        Me.lblEffectiveDate.Size = New System.Drawing.Size(112, 20)
        Me.lblEffectiveDate.TabIndex = 40
        Me.lblEffectiveDate.Text = "Effective Date"
        Me.lblEffectiveDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnPricingTable_4
        '
        Me.btnPricingTable_4.Appearance.Options.UseTextOptions = True
        Me.btnPricingTable_4.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnPricingTable_4.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnPricingTable_4.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPricingTable_4.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnPricingTable_4.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnPricingTable_4.Location = New System.Drawing.Point(451, 204)
        Me.btnPricingTable_4.Name = "btnPricingTable_4"
        Me.btnPricingTable_4.Size = New System.Drawing.Size(24, 21)
        Me.btnPricingTable_4.TabIndex = 18
        Me.btnPricingTable_4.Text = "..."
        Me.btnPricingTable_4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnPricingTable_4.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnPricingTable_4.Visible = False
        '
        'lblPricingTable_3
        '
        Me.lblPricingTable_3.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPricingTable_3.Appearance.Options.UseFont = True
        Me.lblPricingTable_3.Appearance.Options.UseTextOptions = True
        Me.lblPricingTable_3.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblPricingTable_3.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblPricingTable_3.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblPricingTable_3.Image = Nothing
        Me.lblPricingTable_3.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPricingTable_3.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblPricingTable_3.Location = New System.Drawing.Point(8, 178)
        Me.lblPricingTable_3.Name = "lblPricingTable_3"
        Me.lblPricingTable_3.Size = New System.Drawing.Size(185, 20)
        Me.lblPricingTable_3.TabIndex = 12
        Me.lblPricingTable_3.Text = "Pricing Table 3"
        Me.lblPricingTable_3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblPricingTable_3.Visible = False
        '
        'lblPricingTable_5
        '
        Me.lblPricingTable_5.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPricingTable_5.Appearance.Options.UseFont = True
        Me.lblPricingTable_5.Appearance.Options.UseTextOptions = True
        Me.lblPricingTable_5.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblPricingTable_5.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblPricingTable_5.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblPricingTable_5.Image = Nothing
        Me.lblPricingTable_5.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPricingTable_5.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblPricingTable_5.Location = New System.Drawing.Point(8, 229)
        Me.lblPricingTable_5.Name = "lblPricingTable_5"
        Me.lblPricingTable_5.Size = New System.Drawing.Size(185, 20)
        Me.lblPricingTable_5.TabIndex = 20
        Me.lblPricingTable_5.Text = "Pricing Table 5"
        Me.lblPricingTable_5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblPricingTable_5.Visible = False
        '
        'btnPricingTable_3
        '
        Me.btnPricingTable_3.Appearance.Options.UseTextOptions = True
        Me.btnPricingTable_3.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnPricingTable_3.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnPricingTable_3.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPricingTable_3.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnPricingTable_3.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnPricingTable_3.Location = New System.Drawing.Point(451, 178)
        Me.btnPricingTable_3.Name = "btnPricingTable_3"
        Me.btnPricingTable_3.Size = New System.Drawing.Size(24, 21)
        Me.btnPricingTable_3.TabIndex = 14
        Me.btnPricingTable_3.Text = "..."
        Me.btnPricingTable_3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnPricingTable_3.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnPricingTable_3.Visible = False
        '
        'lblPricingTable_2
        '
        Me.lblPricingTable_2.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPricingTable_2.Appearance.Options.UseFont = True
        Me.lblPricingTable_2.Appearance.Options.UseTextOptions = True
        Me.lblPricingTable_2.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblPricingTable_2.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblPricingTable_2.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblPricingTable_2.Image = Nothing
        Me.lblPricingTable_2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPricingTable_2.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblPricingTable_2.Location = New System.Drawing.Point(8, 152)
        Me.lblPricingTable_2.Name = "lblPricingTable_2"
        Me.lblPricingTable_2.Size = New System.Drawing.Size(185, 20)
        Me.lblPricingTable_2.TabIndex = 8
        Me.lblPricingTable_2.Text = "Pricing Table 2"
        Me.lblPricingTable_2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblPricingTable_2.Visible = False
        '
        'lblPricingTable_1
        '
        Me.lblPricingTable_1.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPricingTable_1.Appearance.Options.UseFont = True
        Me.lblPricingTable_1.Appearance.Options.UseTextOptions = True
        Me.lblPricingTable_1.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblPricingTable_1.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblPricingTable_1.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblPricingTable_1.Image = Nothing
        Me.lblPricingTable_1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPricingTable_1.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblPricingTable_1.Location = New System.Drawing.Point(8, 126)
        Me.lblPricingTable_1.Name = "lblPricingTable_1"
        Me.lblPricingTable_1.Size = New System.Drawing.Size(185, 20)
        Me.lblPricingTable_1.TabIndex = 4
        Me.lblPricingTable_1.Text = "Pricing Table 1"
        Me.lblPricingTable_1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnPricingTable_1
        '
        Me.btnPricingTable_1.Appearance.Options.UseTextOptions = True
        Me.btnPricingTable_1.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnPricingTable_1.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnPricingTable_1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPricingTable_1.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnPricingTable_1.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnPricingTable_1.Location = New System.Drawing.Point(451, 126)
        Me.btnPricingTable_1.Name = "btnPricingTable_1"
        Me.btnPricingTable_1.Size = New System.Drawing.Size(24, 22)
        Me.btnPricingTable_1.TabIndex = 6
        Me.btnPricingTable_1.Text = "..."
        Me.btnPricingTable_1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnPricingTable_1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'lblPricingCode
        '
        Me.lblPricingCode.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPricingCode.Appearance.Options.UseFont = True
        Me.lblPricingCode.Appearance.Options.UseTextOptions = True
        Me.lblPricingCode.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblPricingCode.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblPricingCode.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblPricingCode.Image = Nothing
        Me.lblPricingCode.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPricingCode.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblPricingCode.Location = New System.Drawing.Point(81, 26)
        Me.lblPricingCode.Name = "lblPricingCode"
        Me.lblPricingCode.Size = New System.Drawing.Size(112, 20)
        Me.lblPricingCode.TabIndex = 0
        Me.lblPricingCode.Text = "Code"
        Me.lblPricingCode.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowsePricingCode
        '
        Me.btnBrowsePricingCode.Appearance.Options.UseTextOptions = True
        Me.btnBrowsePricingCode.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnBrowsePricingCode.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnBrowsePricingCode.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowsePricingCode.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnBrowsePricingCode.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnBrowsePricingCode.Location = New System.Drawing.Point(451, 26)
        Me.btnBrowsePricingCode.Name = "btnBrowsePricingCode"
        Me.btnBrowsePricingCode.Size = New System.Drawing.Size(24, 21)
        Me.btnBrowsePricingCode.TabIndex = 2
        Me.btnBrowsePricingCode.Text = "..."
        Me.btnBrowsePricingCode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowsePricingCode.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'chkSupplierInit
        '
        Me.chkSupplierInit.AutoCheck = True
        Me.chkSupplierInit.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkSupplierInit.Location = New System.Drawing.Point(201, 528)
        Me.chkSupplierInit.Name = "chkSupplierInit"
        Me.chkSupplierInit.Properties.Appearance.Options.UseTextOptions = True
        Me.chkSupplierInit.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkSupplierInit.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkSupplierInit.Properties.Caption = "Supplier Initiated"
        Me.chkSupplierInit.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkSupplierInit.Size = New System.Drawing.Size(120, 20)
        Me.chkSupplierInit.TabIndex = 67
        Me.chkSupplierInit.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkSupplierInit.Visible = False
        '
        'txtSupplier
        '
        Me.txtSupplier.AlwaysExactMatch = False
        Me.txtSupplier.BrowseButton = Me.btnBrowseSupplier
        Me.txtSupplier.BrowseButtonExist = True
        Me.txtSupplier.Code = ""
        Me.txtSupplier.Description = ""
        Me.txtSupplier.DetailsObject = Nothing
        Me.txtSupplier.DisableMoveToNextField = False
        Me.txtSupplier.DoNotBrowseEmpty = False
        Me.txtSupplier.EditValue = ""
        Me.txtSupplier.HideSelection = True
        Me.txtSupplier.ID = CType(0, Long)
        Me.txtSupplier.ImageBrowseButton = Nothing
        Me.txtSupplier.Location = New System.Drawing.Point(201, 554)
        Me.txtSupplier.MaxLength = 20
        Me.txtSupplier.MenuName = "mnuCreditor_Listbox"
        Me.txtSupplier.MinLength = 0
        Me.txtSupplier.Mode = LANTAVIA_DX_Controls.DisplayMode.ReadOnly
        Me.txtSupplier.Name = "txtSupplier"
        Me.txtSupplier.NumericValue = CType(0R, Double)
        Me.txtSupplier.ParamName = ""
        Me.txtSupplier.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtSupplier.Properties.Appearance.Options.UseTextOptions = True
        Me.txtSupplier.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtSupplier.Properties.MaxLength = 20
        Me.txtSupplier.Required = False
        Me.txtSupplier.SearchField1Value = ""
        Me.txtSupplier.SearchField2Value = ""
        Me.txtSupplier.ShortcutsEnabled = True
        Me.txtSupplier.ShowButtonTooltip = False
        Me.txtSupplier.Size = New System.Drawing.Size(208, 20)
        Me.txtSupplier.SuppressLookup = False
        Me.txtSupplier.TabIndex = 63
        Me.txtSupplier.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtSupplier.Visible = False
        '
        'btnBrowseSupplier
        '
        Me.btnBrowseSupplier.Appearance.Options.UseTextOptions = True
        Me.btnBrowseSupplier.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnBrowseSupplier.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnBrowseSupplier.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseSupplier.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnBrowseSupplier.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnBrowseSupplier.Location = New System.Drawing.Point(417, 554)
        Me.btnBrowseSupplier.Name = "btnBrowseSupplier"
        Me.btnBrowseSupplier.Size = New System.Drawing.Size(24, 21)
        Me.btnBrowseSupplier.TabIndex = 64
        Me.btnBrowseSupplier.Text = "..."
        Me.btnBrowseSupplier.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowseSupplier.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnBrowseSupplier.Visible = False
        '
        'lblSupplier
        '
        Me.lblSupplier.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSupplier.Appearance.Options.UseFont = True
        Me.lblSupplier.Appearance.Options.UseTextOptions = True
        Me.lblSupplier.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblSupplier.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblSupplier.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblSupplier.Image = Nothing
        Me.lblSupplier.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblSupplier.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblSupplier.Location = New System.Drawing.Point(124, 554)
        Me.lblSupplier.Name = "lblSupplier"
        Me.lblSupplier.Size = New System.Drawing.Size(69, 20)
        Me.lblSupplier.TabIndex = 62
        Me.lblSupplier.Text = "Supplier"
        Me.lblSupplier.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblSupplier.Visible = False
        '
        'lblClaimAmount
        '
        Me.lblClaimAmount.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblClaimAmount.Appearance.Options.UseFont = True
        Me.lblClaimAmount.Appearance.Options.UseTextOptions = True
        Me.lblClaimAmount.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblClaimAmount.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblClaimAmount.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblClaimAmount.Image = Nothing
        Me.lblClaimAmount.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblClaimAmount.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblClaimAmount.Location = New System.Drawing.Point(124, 579)
        Me.lblClaimAmount.Name = "lblClaimAmount"
        Me.lblClaimAmount.Size = New System.Drawing.Size(69, 20)
        Me.lblClaimAmount.TabIndex = 65
        Me.lblClaimAmount.Text = "Claim Value"
        Me.lblClaimAmount.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblClaimAmount.Visible = False
        '
        'txtClaimAmount
        '
        Me.txtClaimAmount.DisableMoveToNextField = False
        Me.txtClaimAmount.HideSelection = True
        Me.txtClaimAmount.Location = New System.Drawing.Point(201, 579)
        Me.txtClaimAmount.MaxLength = 0
        Me.txtClaimAmount.MinLength = 0
        Me.txtClaimAmount.Name = "txtClaimAmount"
        Me.txtClaimAmount.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtClaimAmount.Properties.Appearance.Options.UseTextOptions = True
        Me.txtClaimAmount.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtClaimAmount.Required = False
        Me.txtClaimAmount.ShortcutsEnabled = True
        Me.txtClaimAmount.Size = New System.Drawing.Size(208, 20)
        Me.txtClaimAmount.TabIndex = 66
        Me.txtClaimAmount.Tag = "Currency"
        Me.txtClaimAmount.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtClaimAmount.Visible = False
        '
        'chkRetainPricingCode
        '
        Me.chkRetainPricingCode.AutoCheck = True
        Me.chkRetainPricingCode.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRetainPricingCode.Location = New System.Drawing.Point(484, 28)
        Me.chkRetainPricingCode.Name = "chkRetainPricingCode"
        Me.chkRetainPricingCode.Properties.Appearance.Options.UseTextOptions = True
        Me.chkRetainPricingCode.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkRetainPricingCode.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetainPricingCode.Properties.Caption = "Retain Value"
        Me.chkRetainPricingCode.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetainPricingCode.Size = New System.Drawing.Size(120, 20)
        Me.chkRetainPricingCode.TabIndex = 3
        Me.chkRetainPricingCode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkRetainEffectiveDate
        '
        Me.chkRetainEffectiveDate.AutoCheck = True
        Me.chkRetainEffectiveDate.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRetainEffectiveDate.Location = New System.Drawing.Point(484, 54)
        Me.chkRetainEffectiveDate.Name = "chkRetainEffectiveDate"
        Me.chkRetainEffectiveDate.Properties.Appearance.Options.UseTextOptions = True
        Me.chkRetainEffectiveDate.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkRetainEffectiveDate.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetainEffectiveDate.Properties.Caption = "Retain Value"
        Me.chkRetainEffectiveDate.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRetainEffectiveDate.Size = New System.Drawing.Size(120, 20)
        Me.chkRetainEffectiveDate.TabIndex = 44
        Me.chkRetainEffectiveDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmPricing
        '
        Me.Appearance.Options.UseFont = True
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(1149, 845)
        Me.Controls.Add(Me.PanelMain)
        Me.Controls.Add(Me.pnlExit)
        Me.MinimumSize = New System.Drawing.Size(832, 584)
        Me.Name = "frmPricing"
        Me.Text = "Pricing"
        Me.Theme = LANTAVIA_DX_Controls.enumTheme.Light
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.pnlExit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlExit.ResumeLayout(False)
        CType(Me.chkActive.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtMinimumValue.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtFixedValue.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PanelMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelMain.ResumeLayout(False)
        CType(Me.txtComments.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRetain12.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPricingTable_12.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRetain11.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPricingTable_11.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRetain10.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPricingTable_10.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtMaximumQtyType.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtMaximumQty.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdPricingAuditLog, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvPricingAuditLog, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdQtyBreak, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvQtyBreak, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtNotes.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRetain9.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRetain8.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRetain7.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRetain6.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPricingTable_7.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPricingTable_8.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPricingTable_9.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPricingTable_6.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRetainReviewDate.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtpReviewDate.Properties.CalendarTimeProperties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtpReviewDate.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRetainEndDate.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtpEndDate.Properties.CalendarTimeProperties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtpEndDate.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRetain5.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRetain4.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRetain3.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRetain2.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRetain1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPricingTable_3.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPricingTable_4.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPricingTable_5.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPricingTable_2.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPricingTable_1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPricingCode.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtpEffectiveDate.Properties.CalendarTimeProperties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtpEffectiveDate.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkSupplierInit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSupplier.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtClaimAmount.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRetainPricingCode.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRetainEffectiveDate.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
