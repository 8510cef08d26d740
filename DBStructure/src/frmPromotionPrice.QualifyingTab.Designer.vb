Partial Class frmPromotionPrice
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form
    Implements CentralHandlerLibrary.IDocumentID

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart4()

        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPromotionPrice))
        Dim DataGridCell13 As LANTAVIAGrid.DataGridCell = New LANTAVIAGrid.DataGridCell()
        Dim DataGridCell14 As LANTAVIAGrid.DataGridCell = New LANTAVIAGrid.DataGridCell()
        Dim DataGridCell15 As LANTAVIAGrid.DataGridCell = New LANTAVIAGrid.DataGridCell()
        Me.pnlCustomerSelection.Controls.Add(Me.txtCustomer)
        Me.pnlCustomerSelection.Controls.Add(Me.txtCustomerGroup)
        Me.pnlCustomerSelection.Controls.Add(Me.btnBrowseCustomer)
        Me.pnlCustomerSelection.Location = New System.Drawing.Point(2, 109)
        Me.pnlCustomerSelection.Name = "pnlCustomerSelection"
        Me.pnlCustomerSelection.Size = New System.Drawing.Size(462, 51)
        Me.pnlCustomerSelection.TabIndex = 11
        '
        'rdoMultiCustomer
        '
        Me.rdoMultiCustomer.AutoCheck = True
        Me.rdoMultiCustomer.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoMultiCustomer.Image = Nothing
        Me.rdoMultiCustomer.Location = New System.Drawing.Point(375, 3)
        Me.rdoMultiCustomer.Name = "rdoMultiCustomer"
        Me.rdoMultiCustomer.Properties.Appearance.Options.UseTextOptions = True
        Me.rdoMultiCustomer.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.[Near]
        Me.rdoMultiCustomer.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoMultiCustomer.Properties.Caption = "Multiple"
        Me.rdoMultiCustomer.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
        Me.rdoMultiCustomer.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoMultiCustomer.Size = New System.Drawing.Size(84, 20)
        Me.rdoMultiCustomer.TabIndex = 2
        Me.rdoMultiCustomer.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkLimitRepeats
        '
        Me.chkLimitRepeats.AutoCheck = True
        Me.chkLimitRepeats.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkLimitRepeats.Location = New System.Drawing.Point(48, 275)
        Me.chkLimitRepeats.Name = "chkLimitRepeats"
        Me.chkLimitRepeats.Properties.Appearance.Options.UseTextOptions = True
        Me.chkLimitRepeats.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.[Near]
        Me.chkLimitRepeats.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkLimitRepeats.Properties.Caption = "Limit to"
        Me.chkLimitRepeats.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkLimitRepeats.Size = New System.Drawing.Size(65, 20)
        Me.chkLimitRepeats.TabIndex = 20
        Me.chkLimitRepeats.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkLimitRepeats.UseVisualStyleBackColor = True
        '
        'grpProducts
        '
        Me.grpProducts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpProducts.Controls.Add(Me.grdProducts)
        Me.grpProducts.GroupStyle = DevExpress.Utils.GroupStyle.Card
        Me.grpProducts.Location = New System.Drawing.Point(464, 168)
        Me.grpProducts.Name = "grpProducts"
        Me.grpProducts.Size = New System.Drawing.Size(586, 151)
        Me.grpProducts.TabIndex = 14
        Me.grpProducts.Text = "Products / Groups"
        Me.grpProducts.Visible = False
        '
        'grdProducts
        '
        Me.grdProducts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdProducts.ColourCache = CType(resources.GetObject("grdProducts.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        DataGridCell13.ColumnNumber = 0
        DataGridCell13.RowNumber = -2147483648
        Me.grdProducts.CurrentCell = DataGridCell13
        Me.grdProducts.FieldCalculationObject = Nothing
        Me.grdProducts.GetDataTime = CType(0D, Decimal)
        Me.grdProducts.GridColumnInfo = Nothing
        Me.grdProducts.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdProducts.Location = New System.Drawing.Point(10, 18)
        Me.grdProducts.MainView = Me.gdvProducts
        Me.grdProducts.Name = "grdProducts"
        Me.grdProducts.NextControl = Nothing
        Me.grdProducts.PreviousControl = Nothing
        Me.grdProducts.QueryObject = Nothing
        Me.grdProducts.ReadOnly = False
        Me.grdProducts.ShowTopRow = CType(0, Long)
        Me.grdProducts.Size = New System.Drawing.Size(570, 127)
        Me.grdProducts.TabIndex = 0
        Me.grdProducts.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvProducts})
        '
        'gdvProducts
        '
        Me.gdvProducts.ActiveFilterEnabled = False
        Me.gdvProducts.AllowDetailRowResizing = True
        Me.gdvProducts.DontAutoResizeGridConfig = False
        Me.gdvProducts.GridControl = Me.grdProducts
        Me.gdvProducts.GridInit = Nothing
        Me.gdvProducts.Name = "gdvProducts"
        Me.gdvProducts.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvProducts.OptionsCustomization.AllowFilter = False
        Me.gdvProducts.OptionsCustomization.AllowGroup = False
        Me.gdvProducts.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvProducts.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvProducts.OptionsNavigation.UseTabKey = False
        Me.gdvProducts.OptionsSelection.EnableAppearanceFocusedCell = False
        Me.gdvProducts.OptionsSelection.EnableAppearanceFocusedRow = False
        Me.gdvProducts.OptionsView.ShowFilterPanelMode = DevExpress.XtraGrid.Views.Base.ShowFilterPanelMode.Never
        Me.gdvProducts.OptionsView.ShowGroupPanel = False
        Me.gdvProducts.OptionsView.ShowIndicator = False
        Me.gdvProducts.ShowBackColourOnSelectedRows = False
        '
        'grpCustExclusions
        '
        Me.grpCustExclusions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpCustExclusions.Appearance.ForeColor = System.Drawing.Color.Red
        Me.grpCustExclusions.Appearance.Options.UseForeColor = True
        Me.grpCustExclusions.Controls.Add(Me.grdCustExclusions)
        Me.grpCustExclusions.GroupStyle = DevExpress.Utils.GroupStyle.Card
        Me.grpCustExclusions.Location = New System.Drawing.Point(464, 9)
        Me.grpCustExclusions.Name = "grpCustExclusions"
        Me.grpCustExclusions.Size = New System.Drawing.Size(586, 148)
        Me.grpCustExclusions.TabIndex = 27
        Me.grpCustExclusions.Text = "Exclusions"
        Me.grpCustExclusions.Visible = False
        '
        'grdCustExclusions
        '
        Me.grdCustExclusions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdCustExclusions.ColourCache = CType(resources.GetObject("grdCustExclusions.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        DataGridCell14.ColumnNumber = 0
        DataGridCell14.RowNumber = -2147483648
        Me.grdCustExclusions.CurrentCell = DataGridCell14
        Me.grdCustExclusions.FieldCalculationObject = Nothing
        Me.grdCustExclusions.GetDataTime = CType(0D, Decimal)
        Me.grdCustExclusions.GridColumnInfo = Nothing
        Me.grdCustExclusions.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdCustExclusions.Location = New System.Drawing.Point(10, 18)
        Me.grdCustExclusions.MainView = Me.gdvCustExclusions
        Me.grdCustExclusions.Name = "grdCustExclusions"
        Me.grdCustExclusions.NextControl = Nothing
        Me.grdCustExclusions.PreviousControl = Nothing
        Me.grdCustExclusions.QueryObject = Nothing
        Me.grdCustExclusions.ReadOnly = False
        Me.grdCustExclusions.ShowTopRow = CType(0, Long)
        Me.grdCustExclusions.Size = New System.Drawing.Size(570, 124)
        Me.grdCustExclusions.TabIndex = 0
        Me.grdCustExclusions.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvCustExclusions})
        '
        'gdvCustExclusions
        '
        Me.gdvCustExclusions.ActiveFilterEnabled = False
        Me.gdvCustExclusions.AllowDetailRowResizing = True
        Me.gdvCustExclusions.DontAutoResizeGridConfig = False
        Me.gdvCustExclusions.GridControl = Me.grdCustExclusions
        Me.gdvCustExclusions.GridInit = Nothing
        Me.gdvCustExclusions.Name = "gdvCustExclusions"
        Me.gdvCustExclusions.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvCustExclusions.OptionsCustomization.AllowFilter = False
        Me.gdvCustExclusions.OptionsCustomization.AllowGroup = False
        Me.gdvCustExclusions.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvCustExclusions.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvCustExclusions.OptionsNavigation.UseTabKey = False
        Me.gdvCustExclusions.OptionsSelection.EnableAppearanceFocusedCell = False
        Me.gdvCustExclusions.OptionsSelection.EnableAppearanceFocusedRow = False
        Me.gdvCustExclusions.OptionsView.ShowFilterPanelMode = DevExpress.XtraGrid.Views.Base.ShowFilterPanelMode.Never
        Me.gdvCustExclusions.OptionsView.ShowGroupPanel = False
        Me.gdvCustExclusions.OptionsView.ShowIndicator = False
        Me.gdvCustExclusions.ShowBackColourOnSelectedRows = False
        '
        'chkRestrictWarehouse
        '
        Me.chkRestrictWarehouse.AutoCheck = True
        Me.chkRestrictWarehouse.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRestrictWarehouse.Location = New System.Drawing.Point(48, 300)
        Me.chkRestrictWarehouse.Name = "chkRestrictWarehouse"
        Me.chkRestrictWarehouse.Properties.Appearance.Options.UseTextOptions = True
        Me.chkRestrictWarehouse.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.[Near]
        Me.chkRestrictWarehouse.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRestrictWarehouse.Properties.Caption = "Valid for single warehouse only"
        Me.chkRestrictWarehouse.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.chkRestrictWarehouse.Size = New System.Drawing.Size(189, 20)
        Me.chkRestrictWarehouse.TabIndex = 23
        Me.chkRestrictWarehouse.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkRestrictWarehouse.UseVisualStyleBackColor = True
        '
        'txtCode
        '
        Me.txtCode.AlwaysExactMatch = False
        Me.txtCode.BrowseButton = Me.btnBrowseCode
        Me.txtCode.BrowseButtonExist = True
        Me.txtCode.Code = ""
        Me.txtCode.Description = ""
        Me.txtCode.DetailsObject = Nothing
        Me.txtCode.DisableMoveToNextField = False
        Me.txtCode.DoNotBrowseEmpty = False
        Me.txtCode.EditValue = ""
        Me.txtCode.HideSelection = True
        Me.txtCode.ID = CType(0, Long)
        Me.txtCode.ImageBrowseButton = Nothing
        Me.txtCode.Location = New System.Drawing.Point(123, 9)
        Me.txtCode.MaxLength = 0
        Me.txtCode.MenuName = "mnuPromotionPricing_Listbox"
        Me.txtCode.MinLength = 0
        Me.txtCode.Mode = LANTAVIA_DX_Controls.DisplayMode.ReadOnly
        Me.txtCode.Name = "txtCode"
        Me.txtCode.NumericValue = CType(0, Double)
        Me.txtCode.ParamName = ""
        Me.txtCode.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtCode.Properties.Appearance.Options.UseTextOptions = True
        Me.txtCode.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.[Near]
        Me.txtCode.Required = False
        Me.txtCode.SearchField1Value = ""
        Me.txtCode.SearchField2Value = ""
        Me.txtCode.ShortcutsEnabled = True
        Me.txtCode.ShowButtonTooltip = False
        Me.txtCode.Size = New System.Drawing.Size(124, 20)
        Me.txtCode.SuppressLookup = False
        Me.txtCode.TabIndex = 1
        Me.txtCode.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'btnBrowseCode
        '
        Me.btnBrowseCode.Appearance.Options.UseTextOptions = True
        Me.btnBrowseCode.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnBrowseCode.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnBrowseCode.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseCode.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnBrowseCode.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnBrowseCode.Location = New System.Drawing.Point(253, 9)
        Me.btnBrowseCode.Name = "btnBrowseCode"
        Me.btnBrowseCode.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseCode.TabIndex = 2
        Me.btnBrowseCode.Text = "..."
        Me.btnBrowseCode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowseCode.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnBrowseCode.UseVisualStyleBackColor = True
        '
        'lblCode
        '
        Me.lblCode.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCode.Appearance.Options.UseFont = True
        Me.lblCode.Appearance.Options.UseTextOptions = True
        Me.lblCode.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblCode.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblCode.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.lblCode.Image = Nothing
        Me.lblCode.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCode.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblCode.Location = New System.Drawing.Point(6, 9)
        Me.lblCode.Name = "lblCode"
        Me.lblCode.Size = New System.Drawing.Size(108, 20)
        Me.lblCode.TabIndex = 0
        Me.lblCode.Text = "Code"
        Me.lblCode.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtEndDate
        '
        Me.txtEndDate.DisableMoveToNextField = False
        Me.txtEndDate.HideSelection = True
        Me.txtEndDate.Location = New System.Drawing.Point(164, 84)
        Me.txtEndDate.MaxLength = 0
        Me.txtEndDate.MinLength = 0
        Me.txtEndDate.Name = "txtEndDate"
        Me.txtEndDate.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtEndDate.Properties.Appearance.Options.UseTextOptions = True
        Me.txtEndDate.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.[Near]
        Me.txtEndDate.Required = False
        Me.txtEndDate.ShortcutsEnabled = True
        Me.txtEndDate.Size = New System.Drawing.Size(100, 20)
        Me.txtEndDate.TabIndex = 10
        Me.txtEndDate.Tag = "DATE_Medium"
        Me.txtEndDate.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtEndDate.Visible = False
        '
        'txtEffectiveDate
        '
        Me.txtEffectiveDate.DisableMoveToNextField = False
        Me.txtEffectiveDate.HideSelection = True
        Me.txtEffectiveDate.Location = New System.Drawing.Point(168, 58)
        Me.txtEffectiveDate.MaxLength = 0
        Me.txtEffectiveDate.MinLength = 0
        Me.txtEffectiveDate.Name = "txtEffectiveDate"
        Me.txtEffectiveDate.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtEffectiveDate.Properties.Appearance.Options.UseTextOptions = True
        Me.txtEffectiveDate.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.[Near]
        Me.txtEffectiveDate.Required = False
        Me.txtEffectiveDate.ShortcutsEnabled = True
        Me.txtEffectiveDate.Size = New System.Drawing.Size(100, 20)
        Me.txtEffectiveDate.TabIndex = 7
        Me.txtEffectiveDate.Tag = "DATE_Medium"
        Me.txtEffectiveDate.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtEffectiveDate.Visible = False
        '
        'pnlCreditorSelection
        '
        Me.pnlCreditorSelection.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.pnlCreditorSelection.Controls.Add(Me.rdoCreditor)
        Me.pnlCreditorSelection.Controls.Add(Me.rdoCreditorGroup)
        Me.pnlCreditorSelection.Controls.Add(Me.btnBrowseCreditorGroup)
        Me.pnlCreditorSelection.Controls.Add(Me.txtCreditor)
        Me.pnlCreditorSelection.Controls.Add(Me.txtCreditorGroup)
        Me.pnlCreditorSelection.Controls.Add(Me.btnBrowseCreditor)
        Me.pnlCreditorSelection.Location = New System.Drawing.Point(25, 109)
        Me.pnlCreditorSelection.Name = "pnlCreditorSelection"
        Me.pnlCreditorSelection.Size = New System.Drawing.Size(388, 51)
        Me.pnlCreditorSelection.TabIndex = 11
        Me.pnlCreditorSelection.Visible = False
        '
        'rdoCreditor
        '
        Me.rdoCreditor.AutoCheck = True
        Me.rdoCreditor.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoCreditor.EditValue = CType(True, Object)
        Me.rdoCreditor.Image = Nothing
        Me.rdoCreditor.Location = New System.Drawing.Point(7, 28)
        Me.rdoCreditor.Name = "rdoCreditor"
        Me.rdoCreditor.Properties.Appearance.Options.UseTextOptions = True
        Me.rdoCreditor.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.rdoCreditor.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoCreditor.Properties.Caption = "Creditor"
        Me.rdoCreditor.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
        Me.rdoCreditor.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoCreditor.Size = New System.Drawing.Size(108, 20)
        Me.rdoCreditor.TabIndex = 1
        Me.rdoCreditor.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'rdoCreditorGroup
        '
        Me.rdoCreditorGroup.AutoCheck = True
        Me.rdoCreditorGroup.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoCreditorGroup.Image = Nothing
        Me.rdoCreditorGroup.Location = New System.Drawing.Point(7, 3)
        Me.rdoCreditorGroup.Name = "rdoCreditorGroup"
        Me.rdoCreditorGroup.Properties.Appearance.Options.UseTextOptions = True
        Me.rdoCreditorGroup.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.rdoCreditorGroup.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoCreditorGroup.Properties.Caption = "Creditor Group"
        Me.rdoCreditorGroup.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
        Me.rdoCreditorGroup.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoCreditorGroup.Size = New System.Drawing.Size(108, 20)
        Me.rdoCreditorGroup.TabIndex = 0
        Me.rdoCreditorGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseCreditorGroup
        '
        Me.btnBrowseCreditorGroup.Appearance.Options.UseTextOptions = True
        Me.btnBrowseCreditorGroup.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnBrowseCreditorGroup.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnBrowseCreditorGroup.Enabled = False
        Me.btnBrowseCreditorGroup.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseCreditorGroup.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnBrowseCreditorGroup.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnBrowseCreditorGroup.Location = New System.Drawing.Point(346, 3)
        Me.btnBrowseCreditorGroup.Name = "btnBrowseCreditorGroup"
        Me.btnBrowseCreditorGroup.Size = New System.Drawing.Size(23, 20)
        Me.btnBrowseCreditorGroup.TabIndex = 3
        Me.btnBrowseCreditorGroup.Text = "..."
        Me.btnBrowseCreditorGroup.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowseCreditorGroup.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnBrowseCreditorGroup.UseVisualStyleBackColor = True
        '
        'txtCreditor
        '
        Me.txtCreditor.AlwaysExactMatch = False
        Me.txtCreditor.BrowseButton = Me.btnBrowseCreditor
        Me.txtCreditor.BrowseButtonExist = True
        Me.txtCreditor.Code = ""
        Me.txtCreditor.Description = ""
        Me.txtCreditor.DetailsObject = Nothing
        Me.txtCreditor.DisableMoveToNextField = False
        Me.txtCreditor.DoNotBrowseEmpty = False
        Me.txtCreditor.EditValue = ""
        Me.txtCreditor.HideSelection = True
        Me.txtCreditor.ID = CType(0, Long)
        Me.txtCreditor.ImageBrowseButton = Nothing
        Me.txtCreditor.Location = New System.Drawing.Point(121, 28)
        Me.txtCreditor.MaxLength = 0
        Me.txtCreditor.MenuName = "mnuCreditor_Listbox"
        Me.txtCreditor.MinLength = 0
        Me.txtCreditor.Mode = LANTAVIA_DX_Controls.DisplayMode.ReadWrite
        Me.txtCreditor.Name = "txtCreditor"
        Me.txtCreditor.NumericValue = CType(0, Double)
        Me.txtCreditor.ParamName = ""
        Me.txtCreditor.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtCreditor.Properties.Appearance.Options.UseTextOptions = True
        Me.txtCreditor.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.[Near]
        Me.txtCreditor.Required = False
        Me.txtCreditor.SearchField1Value = ""
        Me.txtCreditor.SearchField2Value = ""
        Me.txtCreditor.ShortcutsEnabled = True
        Me.txtCreditor.ShowButtonTooltip = False
        Me.txtCreditor.Size = New System.Drawing.Size(219, 20)
        Me.txtCreditor.SuppressLookup = False
        Me.txtCreditor.TabIndex = 4
        Me.txtCreditor.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'btnBrowseCreditor
        '
        Me.btnBrowseCreditor.Appearance.Options.UseTextOptions = True
        Me.btnBrowseCreditor.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.btnBrowseCreditor.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.btnBrowseCreditor.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBrowseCreditor.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.btnBrowseCreditor.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnBrowseCreditor.Location = New System.Drawing.Point(346, 28)
        Me.btnBrowseCreditor.Name = "btnBrowseCreditor"
        Me.btnBrowseCreditor.Size = New System.Drawing.Size(23, 20)
        Me.btnBrowseCreditor.TabIndex = 5
        Me.btnBrowseCreditor.Text = "..."
        Me.btnBrowseCreditor.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnBrowseCreditor.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnBrowseCreditor.UseVisualStyleBackColor = True
        '
        'txtCreditorGroup
        '
        Me.txtCreditorGroup.AlwaysExactMatch = False
        Me.txtCreditorGroup.BrowseButton = Me.btnBrowseCreditorGroup
        Me.txtCreditorGroup.BrowseButtonExist = True
        Me.txtCreditorGroup.Code = ""
        Me.txtCreditorGroup.Description = ""
        Me.txtCreditorGroup.DetailsObject = Nothing
        Me.txtCreditorGroup.DisableMoveToNextField = False
        Me.txtCreditorGroup.DoNotBrowseEmpty = False
        Me.txtCreditorGroup.EditValue = ""
        Me.txtCreditorGroup.HideSelection = True
        Me.txtCreditorGroup.ID = CType(0, Long)
        Me.txtCreditorGroup.ImageBrowseButton = Nothing
        Me.txtCreditorGroup.Location = New System.Drawing.Point(121, 3)
        Me.txtCreditorGroup.MaxLength = 0
        Me.txtCreditorGroup.MenuName = ""
        Me.txtCreditorGroup.MinLength = 0
        Me.txtCreditorGroup.Mode = LANTAVIA_DX_Controls.DisplayMode.ReadWrite
        Me.txtCreditorGroup.Name = "txtCreditorGroup"
        Me.txtCreditorGroup.NumericValue = CType(0, Double)
        Me.txtCreditorGroup.ParamName = "CREDITOR_GROUP"
        Me.txtCreditorGroup.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtCreditorGroup.Properties.Appearance.BackColor = System.Drawing.Color.LightYellow
        Me.txtCreditorGroup.Properties.Appearance.Options.UseBackColor = True
        Me.txtCreditorGroup.Properties.Appearance.Options.UseTextOptions = True
        Me.txtCreditorGroup.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.[Near]
        Me.txtCreditorGroup.Properties.ReadOnly = True
        Me.txtCreditorGroup.Required = False
        Me.txtCreditorGroup.SearchField1Value = ""
        Me.txtCreditorGroup.SearchField2Value = ""
        Me.txtCreditorGroup.ShortcutsEnabled = True
        Me.txtCreditorGroup.ShowButtonTooltip = False
        Me.txtCreditorGroup.Size = New System.Drawing.Size(219, 20)
        Me.txtCreditorGroup.SuppressLookup = False
        Me.txtCreditorGroup.TabIndex = 2
        Me.txtCreditorGroup.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'grpCustomers
        '
        Me.grpCustomers.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpCustomers.Controls.Add(Me.grdCustomers)
        Me.grpCustomers.GroupStyle = DevExpress.Utils.GroupStyle.Card
        Me.grpCustomers.Location = New System.Drawing.Point(423, 47)
        Me.grpCustomers.Name = "grpCustomers"
        Me.grpCustomers.Size = New System.Drawing.Size(586, 148)
        Me.grpCustomers.TabIndex = 12
        Me.grpCustomers.Text = "Customers / Groups"
        Me.grpCustomers.Visible = False
        '
        'grdCustomers
        '
        Me.grdCustomers.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdCustomers.ColourCache = CType(resources.GetObject("grdCustomers.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        DataGridCell15.ColumnNumber = 0
        DataGridCell15.RowNumber = -2147483648
        Me.grdCustomers.CurrentCell = DataGridCell15
        Me.grdCustomers.FieldCalculationObject = Nothing
        Me.grdCustomers.GetDataTime = CType(0D, Decimal)
        Me.grdCustomers.GridColumnInfo = Nothing
        Me.grdCustomers.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdCustomers.Location = New System.Drawing.Point(10, 18)
        Me.grdCustomers.MainView = Me.gdvCustomers
        Me.grdCustomers.Name = "grdCustomers"
        Me.grdCustomers.NextControl = Nothing
        Me.grdCustomers.PreviousControl = Nothing
        Me.grdCustomers.QueryObject = Nothing
        Me.grdCustomers.ReadOnly = False
        Me.grdCustomers.ShowTopRow = CType(0, Long)
        Me.grdCustomers.Size = New System.Drawing.Size(570, 124)
        Me.grdCustomers.TabIndex = 0
        Me.grdCustomers.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvCustomers})
        '
        'gdvCustomers
        '
        Me.gdvCustomers.ActiveFilterEnabled = False
        Me.gdvCustomers.AllowDetailRowResizing = True
        Me.gdvCustomers.DontAutoResizeGridConfig = False
        Me.gdvCustomers.GridControl = Me.grdCustomers
        Me.gdvCustomers.GridInit = Nothing
        Me.gdvCustomers.Name = "gdvCustomers"
        Me.gdvCustomers.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvCustomers.OptionsCustomization.AllowFilter = False
        Me.gdvCustomers.OptionsCustomization.AllowGroup = False
        Me.gdvCustomers.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvCustomers.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvCustomers.OptionsNavigation.UseTabKey = False
        Me.gdvCustomers.OptionsSelection.EnableAppearanceFocusedCell = False
        Me.gdvCustomers.OptionsSelection.EnableAppearanceFocusedRow = False
        Me.gdvCustomers.OptionsView.ShowFilterPanelMode = DevExpress.XtraGrid.Views.Base.ShowFilterPanelMode.Never
        Me.gdvCustomers.OptionsView.ShowGroupPanel = False
        Me.gdvCustomers.OptionsView.ShowIndicator = False
        Me.gdvCustomers.ShowBackColourOnSelectedRows = False
        '
        'rdoAllProducts
        '
        Me.rdoAllProducts.AutoCheck = True
        Me.rdoAllProducts.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoAllProducts.Image = Nothing
        Me.rdoAllProducts.Location = New System.Drawing.Point(268, 292)
        Me.rdoAllProducts.Name = "rdoAllProducts"
        Me.rdoAllProducts.Properties.Appearance.Options.UseTextOptions = True
        Me.rdoAllProducts.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.[Near]
        Me.rdoAllProducts.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoAllProducts.Properties.Caption = "All Products"
        Me.rdoAllProducts.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
        Me.rdoAllProducts.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoAllProducts.Size = New System.Drawing.Size(106, 20)
        Me.rdoAllProducts.TabIndex = 28
        Me.rdoAllProducts.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoAllProducts.Visible = False
        '
        'rdoAnyProducts
        '
        Me.rdoAnyProducts.AutoCheck = True
        Me.rdoAnyProducts.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoAnyProducts.EditValue = CType(True, Object)
        Me.rdoAnyProducts.Image = Nothing
        Me.rdoAnyProducts.Location = New System.Drawing.Point(10, 289)
        Me.rdoAnyProducts.Name = "rdoAnyProducts"
        Me.rdoAnyProducts.Properties.Appearance.Options.UseTextOptions = True
        Me.rdoAnyProducts.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.rdoAnyProducts.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoAnyProducts.Properties.Caption = "Any Products Totalling:"
        Me.rdoAnyProducts.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
        Me.rdoAnyProducts.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoAnyProducts.Size = New System.Drawing.Size(139, 20)
        Me.rdoAnyProducts.TabIndex = 28
        Me.rdoAnyProducts.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoAnyProducts.Visible = False
        '
        'tabDetails
        '
        Me.tabDetails.Alignment = System.Windows.Forms.TabAlignment.Top
        Me.tabDetails.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabDetails.ItemSize = New System.Drawing.Size(0, 0)
        Me.tabDetails.Location = New System.Drawing.Point(6, 9)
        Me.tabDetails.Name = "tabDetails"
        Me.tabDetails.SelectedIndex = 0
        Me.tabDetails.SelectedTab = Me.tabQualifying
        Me.tabDetails.SelectedTabPage = Me.tabQualifying
        Me.tabDetails.Size = New System.Drawing.Size(1065, 582)
        Me.tabDetails.TabIndex = 0
        Me.tabDetails.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.tabQualifying, Me.tabDiscount})
        '
        'tabQualifying
        '
        Me.tabQualifying.Controls.Add(Me.dtpEndDate)
        Me.tabQualifying.Controls.Add(Me.dtpEffectiveDate)
        Me.tabQualifying.Controls.Add(Me.grpProducts)
        Me.tabQualifying.Controls.Add(Me.lblCode)
        Me.tabQualifying.Controls.Add(Me.grpCustExclusions)
        Me.tabQualifying.Controls.Add(Me.chkRestrictWarehouse)
        Me.tabQualifying.Controls.Add(Me.rdoAllProducts)
        Me.tabQualifying.Controls.Add(Me.chkLimitRepeats)
        Me.tabQualifying.Controls.Add(Me.grpCustomers)
        Me.tabQualifying.Controls.Add(Me.pnlCustomerSelection)
        Me.tabQualifying.Controls.Add(Me.pnlCreditorSelection)
        Me.tabQualifying.Controls.Add(Me.txtCode)
        Me.tabQualifying.Controls.Add(Me.txtEffectiveDate)
        Me.tabQualifying.Controls.Add(Me.pnlProductSelection)
        Me.tabQualifying.Controls.Add(Me.txtEndDate)
        Me.tabQualifying.Controls.Add(Me.btnBrowseCode)
        Me.tabQualifying.Controls.Add(Me.lblWarehouse)
        Me.tabQualifying.Controls.Add(Me.txtRepeatLimit)
        Me.tabQualifying.Controls.Add(Me.txtWarehouse)
        Me.tabQualifying.Controls.Add(Me.lblRepeatsPerSale)
        Me.tabQualifying.Controls.Add(Me.btnBrowseWarehouse)
        Me.tabQualifying.Controls.Add(Me.txtSalesQty)
        Me.tabQualifying.Controls.Add(Me.lblEffectiveDate)
        Me.tabQualifying.Controls.Add(Me.lblSalesQty)
        Me.tabQualifying.Controls.Add(Me.btnBrowseSalesUOM)
        Me.tabQualifying.Controls.Add(Me.lblEndDate)
        Me.tabQualifying.Controls.Add(Me.lblSalesUOM)
        Me.tabQualifying.Controls.Add(Me.lblDescription)
        Me.tabQualifying.Controls.Add(Me.txtSalesUOM)
        Me.tabQualifying.Controls.Add(Me.txtDescription)
        Me.tabQualifying.Controls.Add(Me.rdoAnyProducts)
        Me.tabQualifying.Name = "tabQualifying"
        Me.tabQualifying.Padding = New System.Windows.Forms.Padding(3)
        Me.tabQualifying.Size = New System.Drawing.Size(1063, 557)
        Me.tabQualifying.Text = "Qualifying Conditions"
        '
        'tabDiscount
        '
        Me.tabDiscount.Controls.Add(Me.lblPercentage)
        Me.tabDiscount.Controls.Add(Me.lblDollar)
        Me.tabDiscount.Controls.Add(Me.pnlDiscountPer)
        Me.tabDiscount.Controls.Add(Me.pnlSupplyAltDiscountPer)
        Me.tabDiscount.Controls.Add(Me.rdoSupplyFree)
        Me.tabDiscount.Controls.Add(Me.Panel1)
        Me.tabDiscount.Controls.Add(Me.lblSupplyAltQty)
        Me.tabDiscount.Controls.Add(Me.txtCreditClaim)
        Me.tabDiscount.Controls.Add(Me.lblFreeQty)
        Me.tabDiscount.Controls.Add(Me.grpAltProducts)
        Me.tabDiscount.Controls.Add(Me.txtSupplyAltUOM)
        Me.tabDiscount.Controls.Add(Me.txtSupplier)
        Me.tabDiscount.Controls.Add(Me.rdoDiscount)
        Me.tabDiscount.Controls.Add(Me.lblSupplyAltAmount)
        Me.tabDiscount.Controls.Add(Me.lblSupplyAltUOM)
        Me.tabDiscount.Controls.Add(Me.lblSupplyAltPerc)
        Me.tabDiscount.Controls.Add(Me.btnBrowseSupplyAltUOM)
        Me.tabDiscount.Controls.Add(Me.rdoSupplyAlt)
        Me.tabDiscount.Controls.Add(Me.btnViewCreditClaim)
        Me.tabDiscount.Controls.Add(Me.lblSupplier)
        Me.tabDiscount.Controls.Add(Me.pnlAltProductSelection)
        Me.tabDiscount.Controls.Add(Me.lblLeastvalue)
        Me.tabDiscount.Controls.Add(Me.btnBrowseSupplier)
        Me.tabDiscount.Controls.Add(Me.txtFreeQty)
        Me.tabDiscount.Controls.Add(Me.txtSupplyAltQty)
        Me.tabDiscount.Controls.Add(Me.lblCreditClaim)
        Me.tabDiscount.Controls.Add(Me.chkSupplierInitiated)
        Me.tabDiscount.Controls.Add(Me.txtDiscount)
        Me.tabDiscount.Controls.Add(Me.txtDiscountPer)
        Me.tabDiscount.Controls.Add(Me.txtSupplyAltPrice)
        Me.tabDiscount.Name = "tabDiscount"
        Me.tabDiscount.Padding = New System.Windows.Forms.Padding(3)
        Me.tabDiscount.Size = New System.Drawing.Size(1063, 557)
        Me.tabDiscount.Text = "Discount Details"
        '
        'lblPercentage
        '
        Me.lblPercentage.Appearance.Options.UseTextOptions = True
        Me.lblPercentage.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.[Near]
        Me.lblPercentage.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblPercentage.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.lblPercentage.Image = Nothing
        Me.lblPercentage.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPercentage.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.lblPercentage.Location = New System.Drawing.Point(271, 59)
        Me.lblPercentage.Name = "lblPercentage"
        Me.lblPercentage.Size = New System.Drawing.Size(15, 13)
        Me.lblPercentage.TabIndex = 27
        Me.lblPercentage.Text = "%"
        Me.lblPercentage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPercentage.Visible = False
        '
        'pnlDiscountPer
        '
        Me.pnlDiscountPer.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.pnlDiscountPer.Controls.Add(Me.rdoPercentage)
        Me.pnlDiscountPer.Controls.Add(Me.rdoAmount)
        Me.pnlDiscountPer.Location = New System.Drawing.Point(292, 53)
        Me.pnlDiscountPer.Name = "pnlDiscountPer"
        Me.pnlDiscountPer.Size = New System.Drawing.Size(171, 24)
    End Sub
End Class
