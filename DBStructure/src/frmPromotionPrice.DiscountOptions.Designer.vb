Partial Class frmPromotionPrice
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponentPart3()
        Me.txtSupplyAltProduct.Properties.Appearance.TextOptions.HAlignment = Global.DevExpress.Utils.HorzAlignment.Near
        Me.txtSupplyAltProduct.Properties.ReadOnly = True
        Me.txtSupplyAltProduct.Required = False
        Me.txtSupplyAltProduct.SearchField1Value = ""
        Me.txtSupplyAltProduct.SearchField2Value = ""
        Me.txtSupplyAltProduct.ShortcutsEnabled = True
        Me.txtSupplyAltProduct.ShowButtonTooltip = False
        Me.txtSupplyAltProduct.Size = New System.Drawing.Size(200, 20)
        Me.txtSupplyAltProduct.SuppressLookup = False
        Me.txtSupplyAltProduct.TabIndex = 6
        Me.txtSupplyAltProduct.TabStop = False
        Me.txtSupplyAltProduct.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'btnSupplyAltProduct
        '
        Me.btnSupplyAltProduct.Appearance.Options.UseTextOptions = True
        Me.btnSupplyAltProduct.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnSupplyAltProduct.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnSupplyAltProduct.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSupplyAltProduct.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnSupplyAltProduct.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
        Me.btnSupplyAltProduct.Location = New System.Drawing.Point(353, 29)
        Me.btnSupplyAltProduct.Name = "btnSupplyAltProduct"
        Me.btnSupplyAltProduct.Size = New System.Drawing.Size(24, 20)
        Me.btnSupplyAltProduct.TabIndex = 7
        Me.btnSupplyAltProduct.Text = "..."
        Me.btnSupplyAltProduct.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnSupplyAltProduct.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnSupplyAltProduct.UseVisualStyleBackColor = True
        '
        'txtSupplyAltProdGroup
        '
        Me.txtSupplyAltProdGroup.AlwaysExactMatch = False
        Me.txtSupplyAltProdGroup.BrowseButton = Me.btnBrowseSupplyAltProdGroup
        Me.txtSupplyAltProdGroup.BrowseButtonExist = True
        Me.txtSupplyAltProdGroup.Code = ""
        Me.txtSupplyAltProdGroup.Description = ""
        Me.txtSupplyAltProdGroup.DetailsObject = Nothing
        Me.txtSupplyAltProdGroup.DisableMoveToNextField = False
        Me.txtSupplyAltProdGroup.DoNotBrowseEmpty = False
        Me.txtSupplyAltProdGroup.EditValue = ""
        Me.txtSupplyAltProdGroup.HideSelection = True
        Me.txtSupplyAltProdGroup.ID = CType(0, Long)
        Me.txtSupplyAltProdGroup.ImageBrowseButton = Nothing
        Me.txtSupplyAltProdGroup.Location = New System.Drawing.Point(148, 4)
        Me.txtSupplyAltProdGroup.MaxLength = 0
        Me.txtSupplyAltProdGroup.MenuName = ""
        Me.txtSupplyAltProdGroup.MinLength = 0
        Me.txtSupplyAltProdGroup.Mode = LANTAVIA_DX_Controls.DisplayMode.RESTRICTSELECT
        Me.txtSupplyAltProdGroup.Name = "txtSupplyAltProdGroup"
        Me.txtSupplyAltProdGroup.NumericValue = 0R
        Me.txtSupplyAltProdGroup.ParamName = "PRODUCT_GROUP"
        Me.txtSupplyAltProdGroup.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtSupplyAltProdGroup.Properties.Appearance.BackColor = System.Drawing.Color.LightYellow
        Me.txtSupplyAltProdGroup.Properties.Appearance.Options.UseBackColor = True
        Me.txtSupplyAltProdGroup.Properties.Appearance.Options.UseTextOptions = True
        Me.txtSupplyAltProdGroup.Properties.Appearance.TextOptions.HAlignment = Global.DevExpress.Utils.HorzAlignment.Near
        Me.txtSupplyAltProdGroup.Properties.ReadOnly = True
        Me.txtSupplyAltProdGroup.Required = False
        Me.txtSupplyAltProdGroup.SearchField1Value = ""
        Me.txtSupplyAltProdGroup.SearchField2Value = ""
        Me.txtSupplyAltProdGroup.ShortcutsEnabled = True
        Me.txtSupplyAltProdGroup.ShowButtonTooltip = False
        Me.txtSupplyAltProdGroup.Size = New System.Drawing.Size(200, 20)
        Me.txtSupplyAltProdGroup.SuppressLookup = False
        Me.txtSupplyAltProdGroup.TabIndex = 4
        Me.txtSupplyAltProdGroup.TabStop = False
        Me.txtSupplyAltProdGroup.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'txtSupplyAltQty
        '
        Me.txtSupplyAltQty.DisableMoveToNextField = False
        Me.txtSupplyAltQty.HideSelection = True
        Me.txtSupplyAltQty.Location = New System.Drawing.Point(255, 236)
        Me.txtSupplyAltQty.MaxLength = 0
        Me.txtSupplyAltQty.MinLength = 0
        Me.txtSupplyAltQty.Name = "txtSupplyAltQty"
        Me.txtSupplyAltQty.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtSupplyAltQty.Properties.Appearance.BackColor = System.Drawing.Color.LightYellow
        Me.txtSupplyAltQty.Properties.Appearance.Options.UseBackColor = True
        Me.txtSupplyAltQty.Properties.Appearance.Options.UseTextOptions = True
        Me.txtSupplyAltQty.Properties.Appearance.TextOptions.HAlignment = Global.DevExpress.Utils.HorzAlignment.Near
        Me.txtSupplyAltQty.Properties.ReadOnly = True
        Me.txtSupplyAltQty.Required = False
        Me.txtSupplyAltQty.ShortcutsEnabled = True
        Me.txtSupplyAltQty.Size = New System.Drawing.Size(71, 20)
        Me.txtSupplyAltQty.TabIndex = 15
        Me.txtSupplyAltQty.TabStop = False
        Me.txtSupplyAltQty.Tag = "Decimal"
        Me.txtSupplyAltQty.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'chkSupplierInitiated
        '
        Me.chkSupplierInitiated.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkSupplierInitiated.AutoCheck = True
        Me.chkSupplierInitiated.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkSupplierInitiated.Location = New System.Drawing.Point(788, 184)
        Me.chkSupplierInitiated.Name = "chkSupplierInitiated"
        Me.chkSupplierInitiated.Properties.Appearance.Options.UseTextOptions = True
        Me.chkSupplierInitiated.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkSupplierInitiated.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkSupplierInitiated.Properties.Caption = "Supplier initiated promotion"
        Me.chkSupplierInitiated.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkSupplierInitiated.Size = New System.Drawing.Size(189, 20)
        Me.chkSupplierInitiated.TabIndex = 17
        Me.chkSupplierInitiated.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkSupplierInitiated.UseVisualStyleBackColor = True
        Me.chkSupplierInitiated.Visible = False
        '
        'txtDiscountPer
        '
        Me.txtDiscountPer.DisableMoveToNextField = False
        Me.txtDiscountPer.HideSelection = True
        Me.txtDiscountPer.Location = New System.Drawing.Point(255, 211)
        Me.txtDiscountPer.MaxLength = 0
        Me.txtDiscountPer.MinLength = 0
        Me.txtDiscountPer.Name = "txtDiscountPer"
        Me.txtDiscountPer.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtDiscountPer.Properties.Appearance.BackColor = System.Drawing.Color.LightYellow
        Me.txtDiscountPer.Properties.Appearance.Options.UseBackColor = True
        Me.txtDiscountPer.Properties.Appearance.Options.UseTextOptions = True
        Me.txtDiscountPer.Properties.Appearance.TextOptions.HAlignment = Global.DevExpress.Utils.HorzAlignment.Near
        Me.txtDiscountPer.Properties.ReadOnly = True
        Me.txtDiscountPer.Required = False
        Me.txtDiscountPer.ShortcutsEnabled = True
        Me.txtDiscountPer.Size = New System.Drawing.Size(71, 20)
        Me.txtDiscountPer.TabIndex = 10
        Me.txtDiscountPer.TabStop = False
        Me.txtDiscountPer.Tag = "Currency"
        Me.txtDiscountPer.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'txtSupplyAltPrice
        '
        Me.txtSupplyAltPrice.DisableMoveToNextField = False
        Me.txtSupplyAltPrice.HideSelection = True
        Me.txtSupplyAltPrice.Location = New System.Drawing.Point(255, 185)
        Me.txtSupplyAltPrice.MaxLength = 0
        Me.txtSupplyAltPrice.MinLength = 0
        Me.txtSupplyAltPrice.Name = "txtSupplyAltPrice"
        Me.txtSupplyAltPrice.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtSupplyAltPrice.Properties.Appearance.BackColor = System.Drawing.Color.LightYellow
        Me.txtSupplyAltPrice.Properties.Appearance.Options.UseBackColor = True
        Me.txtSupplyAltPrice.Properties.Appearance.Options.UseTextOptions = True
        Me.txtSupplyAltPrice.Properties.Appearance.TextOptions.HAlignment = Global.DevExpress.Utils.HorzAlignment.Near
        Me.txtSupplyAltPrice.Properties.ReadOnly = True
        Me.txtSupplyAltPrice.Required = False
        Me.txtSupplyAltPrice.ShortcutsEnabled = True
        Me.txtSupplyAltPrice.Size = New System.Drawing.Size(71, 20)
        Me.txtSupplyAltPrice.TabIndex = 10
        Me.txtSupplyAltPrice.TabStop = False
        Me.txtSupplyAltPrice.Tag = "Currency"
        Me.txtSupplyAltPrice.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'txtDiscount
        '
        Me.txtDiscount.DisableMoveToNextField = False
        Me.txtDiscount.HideSelection = True
        Me.txtDiscount.Location = New System.Drawing.Point(195, 55)
        Me.txtDiscount.MaxLength = 0
        Me.txtDiscount.MinLength = 0
        Me.txtDiscount.Name = "txtDiscount"
        Me.txtDiscount.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtDiscount.Properties.Appearance.BackColor = System.Drawing.Color.LightYellow
        Me.txtDiscount.Properties.Appearance.Options.UseBackColor = True
        Me.txtDiscount.Properties.Appearance.Options.UseTextOptions = True
        Me.txtDiscount.Properties.Appearance.TextOptions.HAlignment = Global.DevExpress.Utils.HorzAlignment.Near
        Me.txtDiscount.Properties.ReadOnly = True
        Me.txtDiscount.Required = False
        Me.txtDiscount.ShortcutsEnabled = True
        Me.txtDiscount.Size = New System.Drawing.Size(71, 20)
        Me.txtDiscount.TabIndex = 6
        Me.txtDiscount.TabStop = False
        Me.txtDiscount.Tag = "Currency"
        Me.txtDiscount.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'lblCreditClaim
        '
        Me.lblCreditClaim.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCreditClaim.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCreditClaim.Appearance.Options.UseFont = True
        Me.lblCreditClaim.Appearance.Options.UseTextOptions = True
        Me.lblCreditClaim.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.[Far]
        Me.lblCreditClaim.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblCreditClaim.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblCreditClaim.Image = Nothing
        Me.lblCreditClaim.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCreditClaim.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblCreditClaim.Location = New System.Drawing.Point(709, 233)
        Me.lblCreditClaim.Name = "lblCreditClaim"
        Me.lblCreditClaim.Size = New System.Drawing.Size(73, 20)
        Me.lblCreditClaim.TabIndex = 21
        Me.lblCreditClaim.Text = "Credit Claim"
        Me.lblCreditClaim.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblCreditClaim.Visible = False
        '
        'txtFreeQty
        '
        Me.txtFreeQty.DisableMoveToNextField = False
        Me.txtFreeQty.HideSelection = True
        Me.txtFreeQty.Location = New System.Drawing.Point(116, 31)
        Me.txtFreeQty.MaxLength = 0
        Me.txtFreeQty.MinLength = 0
        Me.txtFreeQty.Name = "txtFreeQty"
        Me.txtFreeQty.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtFreeQty.Properties.Appearance.Options.UseTextOptions = True
        Me.txtFreeQty.Properties.Appearance.TextOptions.HAlignment = Global.DevExpress.Utils.HorzAlignment.Near
        Me.txtFreeQty.Required = False
        Me.txtFreeQty.ShortcutsEnabled = True
        Me.txtFreeQty.Size = New System.Drawing.Size(71, 20)
        Me.txtFreeQty.TabIndex = 4
        Me.txtFreeQty.Tag = "Decimal"
        Me.txtFreeQty.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'lblLeastvalue
        '
        Me.lblLeastvalue.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLeastvalue.Appearance.Options.UseFont = True
        Me.lblLeastvalue.Appearance.Options.UseTextOptions = True
        Me.lblLeastvalue.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.lblLeastvalue.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblLeastvalue.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblLeastvalue.Image = Nothing
        Me.lblLeastvalue.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblLeastvalue.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblLeastvalue.Location = New System.Drawing.Point(198, 31)
        Me.lblLeastvalue.Name = "lblLeastvalue"
        Me.lblLeastvalue.Size = New System.Drawing.Size(191, 20)
        Me.lblLeastvalue.TabIndex = 5
        Me.lblLeastvalue.Text = "(Product with least $ value will apply)"
        Me.lblLeastvalue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSupplier
        '
        Me.lblSupplier.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSupplier.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSupplier.Appearance.Options.UseFont = True
        Me.lblSupplier.Appearance.Options.UseTextOptions = True
        Me.lblSupplier.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.[Far]
        Me.lblSupplier.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblSupplier.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblSupplier.Image = Nothing
        Me.lblSupplier.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblSupplier.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblSupplier.Location = New System.Drawing.Point(709, 207)
        Me.lblSupplier.Name = "lblSupplier"
        Me.lblSupplier.Size = New System.Drawing.Size(73, 20)
        Me.lblSupplier.TabIndex = 18
        Me.lblSupplier.Text = "Supplier"
        Me.lblSupplier.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblSupplier.Visible = False
        '
        'rdoSupplyAlt
        '
        Me.rdoSupplyAlt.AutoCheck = True
        Me.rdoSupplyAlt.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoSupplyAlt.Image = Nothing
        Me.rdoSupplyAlt.Location = New System.Drawing.Point(12, 81)
        Me.rdoSupplyAlt.Name = "rdoSupplyAlt"
        Me.rdoSupplyAlt.Properties.Appearance.Options.UseTextOptions = True
        Me.rdoSupplyAlt.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.rdoSupplyAlt.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoSupplyAlt.Properties.Caption = "Supply alternative product at discount / free price"
        Me.rdoSupplyAlt.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
        Me.rdoSupplyAlt.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoSupplyAlt.Size = New System.Drawing.Size(276, 20)
        Me.rdoSupplyAlt.TabIndex = 2
        Me.rdoSupplyAlt.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnBrowseSupplyAltUOM
        '
        Me.btnBrowseSupplyAltUOM.Appearance.Options.UseTextOptions = True
        Me.btnBrowseSupplyAltUOM.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnBrowseSupplyAltUOM.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnBrowseSupplyAltUOM.Enabled = False
        Me.btnBrowseSupplyAltUOM.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseSupplyAltUOM.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnBrowseSupplyAltUOM.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
        Me.btnBrowseSupplyAltUOM.Location = New System.Drawing.Point(486, 185)
        Me.btnBrowseSupplyAltUOM.Name = "btnBrowseSupplyAltUOM"
        Me.btnBrowseSupplyAltUOM.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseSupplyAltUOM.TabIndex = 13
        Me.btnBrowseSupplyAltUOM.Text = "..."
        Me.btnBrowseSupplyAltUOM.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowseSupplyAltUOM.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnBrowseSupplyAltUOM.UseVisualStyleBackColor = True
        '
        'lblSupplyAltUOM
        '
        Me.lblSupplyAltUOM.Appearance.Options.UseTextOptions = True
        Me.lblSupplyAltUOM.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.[Far]
        Me.lblSupplyAltUOM.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblSupplyAltUOM.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblSupplyAltUOM.Image = Nothing
        Me.lblSupplyAltUOM.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblSupplyAltUOM.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblSupplyAltUOM.Location = New System.Drawing.Point(328, 185)
        Me.lblSupplyAltUOM.Name = "lblSupplyAltUOM"
        Me.lblSupplyAltUOM.Size = New System.Drawing.Size(70, 20)
        Me.lblSupplyAltUOM.TabIndex = 11
        Me.lblSupplyAltUOM.Text = "UOM"
        Me.lblSupplyAltUOM.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'rdoDiscount
        '
        Me.rdoDiscount.AutoCheck = True
        Me.rdoDiscount.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoDiscount.Image = Nothing
        Me.rdoDiscount.Location = New System.Drawing.Point(12, 55)
        Me.rdoDiscount.Name = "rdoDiscount"
        Me.rdoDiscount.Properties.Appearance.Options.UseTextOptions = True
        Me.rdoDiscount.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.rdoDiscount.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoDiscount.Properties.Caption = "Discount per promotional unit"
        Me.rdoDiscount.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
        Me.rdoDiscount.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoDiscount.Size = New System.Drawing.Size(162, 20)
        Me.rdoDiscount.TabIndex = 1
        Me.rdoDiscount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtSupplyAltUOM
        '
        Me.txtSupplyAltUOM.AlwaysExactMatch = False
        Me.txtSupplyAltUOM.BrowseButton = Me.btnBrowseSupplyAltUOM
        Me.txtSupplyAltUOM.BrowseButtonExist = True
        Me.txtSupplyAltUOM.Code = ""
        Me.txtSupplyAltUOM.Description = ""
        Me.txtSupplyAltUOM.DetailsObject = Nothing
        Me.txtSupplyAltUOM.DisableMoveToNextField = False
        Me.txtSupplyAltUOM.DoNotBrowseEmpty = False
        Me.txtSupplyAltUOM.EditValue = ""
        Me.txtSupplyAltUOM.HideSelection = True
        Me.txtSupplyAltUOM.ID = CType(0, Long)
        Me.txtSupplyAltUOM.ImageBrowseButton = Nothing
        Me.txtSupplyAltUOM.Location = New System.Drawing.Point(404, 185)
        Me.txtSupplyAltUOM.MaxLength = 0
        Me.txtSupplyAltUOM.MenuName = "mnuProductUOM_Listbox"
        Me.txtSupplyAltUOM.MinLength = 0
        Me.txtSupplyAltUOM.Mode = LANTAVIA_DX_Controls.DisplayMode.RESTRICTSELECT
        Me.txtSupplyAltUOM.Name = "txtSupplyAltUOM"
        Me.txtSupplyAltUOM.NumericValue = 0R
        Me.txtSupplyAltUOM.ParamName = ""
        Me.txtSupplyAltUOM.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtSupplyAltUOM.Properties.Appearance.BackColor = System.Drawing.Color.LightYellow
        Me.txtSupplyAltUOM.Properties.Appearance.Options.UseBackColor = True
        Me.txtSupplyAltUOM.Properties.Appearance.Options.UseTextOptions = True
        Me.txtSupplyAltUOM.Properties.Appearance.TextOptions.HAlignment = Global.DevExpress.Utils.HorzAlignment.Near
        Me.txtSupplyAltUOM.Properties.ReadOnly = True
        Me.txtSupplyAltUOM.Required = False
        Me.txtSupplyAltUOM.SearchField1Value = ""
        Me.txtSupplyAltUOM.SearchField2Value = ""
        Me.txtSupplyAltUOM.ShortcutsEnabled = True
        Me.txtSupplyAltUOM.ShowButtonTooltip = False
        Me.txtSupplyAltUOM.Size = New System.Drawing.Size(76, 20)
        Me.txtSupplyAltUOM.SuppressLookup = False
        Me.txtSupplyAltUOM.TabIndex = 12
        Me.txtSupplyAltUOM.TabStop = False
        Me.txtSupplyAltUOM.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'lblFreeQty
        '
        Me.lblFreeQty.Appearance.Options.UseTextOptions = True
        Me.lblFreeQty.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.[Far]
        Me.lblFreeQty.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblFreeQty.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblFreeQty.Image = Nothing
        Me.lblFreeQty.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblFreeQty.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblFreeQty.Location = New System.Drawing.Point(46, 31)
        Me.lblFreeQty.Name = "lblFreeQty"
        Me.lblFreeQty.Size = New System.Drawing.Size(64, 20)
        Me.lblFreeQty.TabIndex = 3
        Me.lblFreeQty.Text = "Qty"
        Me.lblFreeQty.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblSupplyAltQty
        '
        Me.lblSupplyAltQty.Appearance.Options.UseTextOptions = True
        Me.lblSupplyAltQty.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.[Far]
        Me.lblSupplyAltQty.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblSupplyAltQty.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblSupplyAltQty.Image = Nothing
        Me.lblSupplyAltQty.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblSupplyAltQty.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblSupplyAltQty.Location = New System.Drawing.Point(106, 236)
        Me.lblSupplyAltQty.Name = "lblSupplyAltQty"
        Me.lblSupplyAltQty.Size = New System.Drawing.Size(123, 20)
        Me.lblSupplyAltQty.TabIndex = 14
        Me.lblSupplyAltQty.Text = "Qty to apply"
        Me.lblSupplyAltQty.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'rdoSupplyFree
        '
        Me.rdoSupplyFree.AutoCheck = True
        Me.rdoSupplyFree.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoSupplyFree.EditValue = True
        Me.rdoSupplyFree.Image = Nothing
        Me.rdoSupplyFree.Location = New System.Drawing.Point(12, 6)
        Me.rdoSupplyFree.Name = "rdoSupplyFree"
        Me.rdoSupplyFree.Properties.Appearance.Options.UseTextOptions = True
        Me.rdoSupplyFree.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.rdoSupplyFree.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoSupplyFree.Properties.Caption = "Supply qualifying product(s) free of charge"
        Me.rdoSupplyFree.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
        Me.rdoSupplyFree.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoSupplyFree.Size = New System.Drawing.Size(276, 20)
        Me.rdoSupplyFree.TabIndex = 0
        Me.rdoSupplyFree.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlExit
        '
        Me.pnlExit.Controls.Add(Me.btnClear)
        Me.pnlExit.Controls.Add(Me.chkActive)
        Me.pnlExit.Controls.Add(Me.lblLastUpdatedDate)
        Me.pnlExit.Controls.Add(Me.lblLastUpdated)
        Me.pnlExit.Controls.Add(Me.btnExit)
        Me.pnlExit.Controls.Add(Me.btnSave)
        Me.pnlExit.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlExit.Location = New System.Drawing.Point(0, 597)
        Me.pnlExit.Name = "pnlExit"
        Me.pnlExit.Size = New System.Drawing.Size(1079, 38)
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
        Me.btnClear.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
        Me.btnClear.Location = New System.Drawing.Point(919, 6)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(72, 24)
        Me.btnClear.TabIndex = 2
        Me.btnClear.Text = "&Clear"
        Me.btnClear.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnClear.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'chkActive
        '
        Me.chkActive.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkActive.AutoCheck = True
        Me.chkActive.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkActive.EditValue = True
        Me.chkActive.Location = New System.Drawing.Point(16, 6)
        Me.chkActive.Name = "chkActive"
        Me.chkActive.Properties.Appearance.Options.UseTextOptions = True
        Me.chkActive.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.chkActive.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkActive.Properties.Caption = "Active"
        Me.chkActive.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkActive.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkActive.Size = New System.Drawing.Size(56, 20)
        Me.chkActive.TabIndex = 4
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
        Me.lblLastUpdatedDate.Location = New System.Drawing.Point(184, 6)
        Me.lblLastUpdatedDate.Name = "lblLastUpdatedDate"
        Me.lblLastUpdatedDate.Size = New System.Drawing.Size(184, 24)
        Me.lblLastUpdatedDate.TabIndex = 6
        Me.lblLastUpdatedDate.Tag = "DATE_AndTime"
        Me.lblLastUpdatedDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLastUpdated
        '
        Me.lblLastUpdated.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLastUpdated.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblLastUpdated.Appearance.Options.UseFont = True
        Me.lblLastUpdated.Appearance.Options.UseTextOptions = True
        Me.lblLastUpdated.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.[Far]
        Me.lblLastUpdated.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblLastUpdated.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblLastUpdated.Image = Nothing
        Me.lblLastUpdated.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblLastUpdated.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblLastUpdated.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblLastUpdated.Location = New System.Drawing.Point(88, 6)
        Me.lblLastUpdated.Name = "lblLastUpdated"
        Me.lblLastUpdated.Size = New System.Drawing.Size(72, 24)
        Me.lblLastUpdated.TabIndex = 5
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
        Me.btnExit.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
        Me.btnExit.Location = New System.Drawing.Point(999, 6)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 3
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
        Me.btnSave.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
        Me.btnSave.Location = New System.Drawing.Point(839, 6)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(72, 24)
        Me.btnSave.TabIndex = 1
        Me.btnSave.Text = "&Save"
        Me.btnSave.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnSave.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'pnlProductSelection
        '
        Me.pnlProductSelection.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.pnlProductSelection.Controls.Add(Me.rdoMultiple)
        Me.pnlProductSelection.Controls.Add(Me.rdoProductStyle)
        Me.pnlProductSelection.Controls.Add(Me.rdoProduct)
        Me.pnlProductSelection.Controls.Add(Me.rdoProductGroup)
        Me.pnlProductSelection.Controls.Add(Me.btnBrowseProductGroup)
        Me.pnlProductSelection.Controls.Add(Me.txtProductStyle)
        Me.pnlProductSelection.Controls.Add(Me.txtProduct)
        Me.pnlProductSelection.Controls.Add(Me.btnBrowseProductStyle)
        Me.pnlProductSelection.Controls.Add(Me.txtProductGroup)
        Me.pnlProductSelection.Controls.Add(Me.btnBrowseProduct)
        Me.pnlProductSelection.Location = New System.Drawing.Point(2, 169)
        Me.pnlProductSelection.Name = "pnlProductSelection"
        Me.pnlProductSelection.Size = New System.Drawing.Size(462, 78)
        Me.pnlProductSelection.TabIndex = 13
        '
        'rdoMultiple
        '
        Me.rdoMultiple.AutoCheck = True
        Me.rdoMultiple.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoMultiple.Image = Nothing
        Me.rdoMultiple.Location = New System.Drawing.Point(375, 2)
        Me.rdoMultiple.Name = "rdoMultiple"
        Me.rdoMultiple.Properties.Appearance.Options.UseTextOptions = True
        Me.rdoMultiple.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.rdoMultiple.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoMultiple.Properties.Caption = "Multiple"
        Me.rdoMultiple.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
        Me.rdoMultiple.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoMultiple.Size = New System.Drawing.Size(84, 20)
        Me.rdoMultiple.TabIndex = 3
        Me.rdoMultiple.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'rdoProductStyle
        '
        Me.rdoProductStyle.AutoCheck = True
        Me.rdoProductStyle.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoProductStyle.Image = Nothing
        Me.rdoProductStyle.Location = New System.Drawing.Point(6, 54)
        Me.rdoProductStyle.Name = "rdoProductStyle"
        Me.rdoProductStyle.Properties.Appearance.Options.UseTextOptions = True
        Me.rdoProductStyle.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.[Far]
        Me.rdoProductStyle.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoProductStyle.Properties.Caption = "Product Style"
        Me.rdoProductStyle.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
        Me.rdoProductStyle.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoProductStyle.Size = New System.Drawing.Size(105, 20)
        Me.rdoProductStyle.TabIndex = 7
        Me.rdoProductStyle.TextAlign = System.Drawing.ContentAlignment.MiddleRight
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
        Me.txtProductStyle.Location = New System.Drawing.Point(121, 54)
        Me.txtProductStyle.MaxLength = 0
        Me.txtProductStyle.MenuName = "mnuIMS_ProductStyle_Listbox"
        Me.txtProductStyle.MinLength = 0
        Me.txtProductStyle.Mode = LANTAVIA_DX_Controls.DisplayMode.RESTRICTSELECT
        Me.txtProductStyle.Name = "txtProductStyle"
        Me.txtProductStyle.NumericValue = 0R
        Me.txtProductStyle.ParamName = ""
        Me.txtProductStyle.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtProductStyle.Properties.Appearance.BackColor = System.Drawing.Color.LightYellow
        Me.txtProductStyle.Properties.Appearance.Options.UseBackColor = True
        Me.txtProductStyle.Properties.Appearance.Options.UseTextOptions = True
        Me.txtProductStyle.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.txtProductStyle.Required = False
        Me.txtProductStyle.SearchField1Value = ""
        Me.txtProductStyle.SearchField2Value = ""
        Me.txtProductStyle.ShortcutsEnabled = True
        Me.txtProductStyle.ShowButtonTooltip = False
        Me.txtProductStyle.Size = New System.Drawing.Size(219, 20)
        Me.txtProductStyle.SuppressLookup = False
        Me.txtProductStyle.TabIndex = 8
        Me.txtProductStyle.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'btnBrowseProductStyle
        '
        Me.btnBrowseProductStyle.Appearance.Options.UseTextOptions = True
        Me.btnBrowseProductStyle.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnBrowseProductStyle.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnBrowseProductStyle.Enabled = False
        Me.btnBrowseProductStyle.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseProductStyle.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnBrowseProductStyle.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
        Me.btnBrowseProductStyle.Location = New System.Drawing.Point(346, 54)
        Me.btnBrowseProductStyle.Name = "btnBrowseProductStyle"
        Me.btnBrowseProductStyle.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseProductStyle.TabIndex = 9
        Me.btnBrowseProductStyle.Text = "..."
        Me.btnBrowseProductStyle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowseProductStyle.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnBrowseProductStyle.UseVisualStyleBackColor = True
        '
        'pnlCustomerSelection
        '
        Me.pnlCustomerSelection.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.pnlCustomerSelection.Controls.Add(Me.rdoMultiCustomer)
        Me.pnlCustomerSelection.Controls.Add(Me.rdoCustomer)
        Me.pnlCustomerSelection.Controls.Add(Me.rdoCustomerGroup)
        Me.pnlCustomerSelection.Controls.Add(Me.btnBrowseCustomerGroup)
    End Sub

End Class
