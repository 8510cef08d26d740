<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPricing_Listing
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents pnlExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents PanelHeader As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents txtPricingRef As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowsePricingRef As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents rdoCustomer As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents rdoStandard As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents splitMain As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents splitTables As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents splitPrices As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents grdPricingCode As LANTAVIAGrid.XtraDBGrid
    Friend WithEvents gdvPricingCode As LANTAVIAGrid.XtraDBGridView
    Friend WithEvents grdTables As LANTAVIAGrid.XtraDBGrid
    Friend WithEvents gdvTables As LANTAVIAGrid.XtraDBGridView
    Friend WithEvents grdEffectiveDate As LANTAVIAGrid.XtraDBGrid
    Friend WithEvents gdvEffectiveDate As LANTAVIAGrid.XtraDBGridView
    Friend WithEvents grdQtyBreak As LANTAVIAGrid.XtraDBGrid
    Friend WithEvents gdvQtyBreak As LANTAVIAGrid.XtraDBGridView
    Friend WithEvents chkActiveOnly As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPricing_Listing))
        Me.pnlExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.chkActiveOnly = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.txtPricingRef = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnBrowsePricingRef = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.PanelHeader = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.rdoCustomer = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.rdoStandard = New LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton()
        Me.splitMain = New DevExpress.XtraEditors.SplitContainerControl()
        Me.splitTables = New DevExpress.XtraEditors.SplitContainerControl()
        Me.splitPrices = New DevExpress.XtraEditors.SplitContainerControl()
        Me.grdPricingCode = New LANTAVIAGrid.XtraDBGrid()
        Me.gdvPricingCode = New LANTAVIAGrid.XtraDBGridView()
        Me.grdTables = New LANTAVIAGrid.XtraDBGrid()
        Me.gdvTables = New LANTAVIAGrid.XtraDBGridView()
        Me.grdEffectiveDate = New LANTAVIAGrid.XtraDBGrid()
        Me.gdvEffectiveDate = New LANTAVIAGrid.XtraDBGridView()
        Me.grdQtyBreak = New LANTAVIAGrid.XtraDBGrid()
        Me.gdvQtyBreak = New LANTAVIAGrid.XtraDBGridView()
        Me.pnlExit.SuspendLayout()
        Me.PanelHeader.SuspendLayout()
        CType(Me.splitMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitMain.Panel1.SuspendLayout()
        Me.splitMain.Panel2.SuspendLayout()
        Me.splitMain.SuspendLayout()
        CType(Me.splitTables, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitTables.Panel1.SuspendLayout()
        Me.splitTables.Panel2.SuspendLayout()
        Me.splitTables.SuspendLayout()
        CType(Me.splitPrices, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitPrices.Panel1.SuspendLayout()
        Me.splitPrices.Panel2.SuspendLayout()
        Me.splitPrices.SuspendLayout()
        CType(Me.grdPricingCode, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvPricingCode, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdTables, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvTables, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdEffectiveDate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvEffectiveDate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdQtyBreak, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvQtyBreak, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlExit
        '
        Me.pnlExit.Controls.Add(Me.btnExit)
        Me.pnlExit.Controls.Add(Me.chkActiveOnly)
        Me.pnlExit.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlExit.Location = New System.Drawing.Point(0, 533)
        Me.pnlExit.Name = "pnlExit"
        Me.pnlExit.Size = New System.Drawing.Size(879, 40)
        Me.pnlExit.TabIndex = 1
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Location = New System.Drawing.Point(799, 8)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 7
        Me.btnExit.Text = "E&xit"
        '
        'chkActiveOnly
        '
        Me.chkActiveOnly.Checked = True
        Me.chkActiveOnly.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkActiveOnly.Location = New System.Drawing.Point(8, 13)
        Me.chkActiveOnly.Name = "chkActiveOnly"
        Me.chkActiveOnly.Size = New System.Drawing.Size(160, 16)
        Me.chkActiveOnly.TabIndex = 4
        Me.chkActiveOnly.Text = "Active Only"
        '
        'txtPricingRef
        '
        Me.txtPricingRef.AlwaysExactMatch = False
        Me.txtPricingRef.BrowseButton = Me.btnBrowsePricingRef
        Me.txtPricingRef.BrowseButtonExist = True
        Me.txtPricingRef.Code = ""
        Me.txtPricingRef.Description = ""
        Me.txtPricingRef.DetailsObject = Nothing
        Me.txtPricingRef.DisableMoveToNextField = False
        Me.txtPricingRef.DoNotBrowseEmpty = False
        Me.txtPricingRef.ID = CType(0, Long)
        Me.txtPricingRef.ImageBrowseButton = Nothing
        Me.txtPricingRef.Location = New System.Drawing.Point(256, 8)
        Me.txtPricingRef.MaxLength = 20
        Me.txtPricingRef.MenuName = "mnudebtor_listbox"
        Me.txtPricingRef.MinLength = 0
        Me.txtPricingRef.Mode = LANTAVIA_DX_Controls.DisplayMode.Code
        Me.txtPricingRef.Name = "txtPricingRef"
        Me.txtPricingRef.NumericValue = CType(0, Double)
        Me.txtPricingRef.ParamName = ""
        Me.txtPricingRef.Required = False
        Me.txtPricingRef.SearchField1Value = ""
        Me.txtPricingRef.SearchField2Value = ""
        Me.txtPricingRef.ShowButtonTooltip = False
        Me.txtPricingRef.ShowTextBoxTooltip = True
        Me.txtPricingRef.Size = New System.Drawing.Size(208, 20)
        Me.txtPricingRef.SuppressLookup = False
        Me.txtPricingRef.TabIndex = 2
        '
        'btnBrowsePricingRef
        '
        Me.btnBrowsePricingRef.Location = New System.Drawing.Point(472, 8)
        Me.btnBrowsePricingRef.Name = "btnBrowsePricingRef"
        Me.btnBrowsePricingRef.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowsePricingRef.TabIndex = 3
        Me.btnBrowsePricingRef.Text = "..."
        '
        'PanelHeader
        '
        Me.PanelHeader.Controls.Add(Me.rdoCustomer)
        Me.PanelHeader.Controls.Add(Me.btnBrowsePricingRef)
        Me.PanelHeader.Controls.Add(Me.txtPricingRef)
        Me.PanelHeader.Controls.Add(Me.rdoStandard)
        Me.PanelHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelHeader.Location = New System.Drawing.Point(0, 0)
        Me.PanelHeader.Name = "PanelHeader"
        Me.PanelHeader.Size = New System.Drawing.Size(879, 40)
        Me.PanelHeader.TabIndex = 0
        '
        'rdoCustomer
        '
        Me.rdoCustomer.Location = New System.Drawing.Point(152, 8)
        Me.rdoCustomer.Name = "rdoCustomer"
        Me.rdoCustomer.Size = New System.Drawing.Size(104, 24)
        Me.rdoCustomer.TabIndex = 1
        Me.rdoCustomer.Text = "Customer"
        Me.rdoCustomer.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
        '
        'rdoStandard
        '
        Me.rdoStandard.Checked = True
        Me.rdoStandard.Location = New System.Drawing.Point(8, 8)
        Me.rdoStandard.Name = "rdoStandard"
        Me.rdoStandard.Size = New System.Drawing.Size(138, 24)
        Me.rdoStandard.TabIndex = 0
        Me.rdoStandard.TabStop = True
        Me.rdoStandard.Text = "Standard (All pricing)"
        Me.rdoStandard.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
        '
        'splitMain
        '
        Me.splitMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitMain.Location = New System.Drawing.Point(0, 40)
        Me.splitMain.Name = "splitMain"
        '
        'splitMain.Panel1
        '
        Me.splitMain.Panel1.Controls.Add(Me.grdPricingCode)
        '
        'splitMain.Panel2
        '
        Me.splitMain.Panel2.Controls.Add(Me.splitTables)
        Me.splitMain.Size = New System.Drawing.Size(879, 493)
        Me.splitMain.SplitterPosition = 241
        Me.splitMain.TabIndex = 1
        '
        'splitTables
        '
        Me.splitTables.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitTables.Location = New System.Drawing.Point(0, 0)
        Me.splitTables.Name = "splitTables"
        Me.splitTables.Horizontal = False
        '
        'splitTables.Panel1
        '
        Me.splitTables.Panel1.Controls.Add(Me.grdTables)
        '
        'splitTables.Panel2
        '
        Me.splitTables.Panel2.Controls.Add(Me.splitPrices)
        Me.splitTables.Size = New System.Drawing.Size(634, 493)
        Me.splitTables.SplitterPosition = 138
        Me.splitTables.TabIndex = 0
        '
        'splitPrices
        '
        Me.splitPrices.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitPrices.Location = New System.Drawing.Point(0, 0)
        Me.splitPrices.Name = "splitPrices"
        Me.splitPrices.Horizontal = False
        '
        'splitPrices.Panel1
        '
        Me.splitPrices.Panel1.Controls.Add(Me.grdEffectiveDate)
        '
        'splitPrices.Panel2
        '
        Me.splitPrices.Panel2.Controls.Add(Me.grdQtyBreak)
        Me.splitPrices.Size = New System.Drawing.Size(634, 351)
        Me.splitPrices.SplitterPosition = 160
        Me.splitPrices.TabIndex = 0
        '
        'grdPricingCode
        '
        Me.grdPricingCode.ColourCache = CType(resources.GetObject("grdPricingCode.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        Me.grdPricingCode.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdPricingCode.FieldCalculationObject = Nothing
        Me.grdPricingCode.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdPricingCode.GridColumnInfo = Nothing
        Me.grdPricingCode.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdPricingCode.Location = New System.Drawing.Point(0, 0)
        Me.grdPricingCode.MainView = Me.gdvPricingCode
        Me.grdPricingCode.Name = "grdPricingCode"
        Me.grdPricingCode.NextControl = Nothing
        Me.grdPricingCode.PreviousControl = Nothing
        Me.grdPricingCode.QueryObject = Nothing
        Me.grdPricingCode.ReadOnly = False
        Me.grdPricingCode.SelectFullRow = True
        Me.grdPricingCode.ShowTopRow = CType(0, Long)
        Me.grdPricingCode.Size = New System.Drawing.Size(241, 493)
        Me.grdPricingCode.TabIndex = 0
        Me.grdPricingCode.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvPricingCode})
        '
        'gdvPricingCode
        '
        Me.gdvPricingCode.AllowDetailRowResizing = True
        Me.gdvPricingCode.DontAutoResizeGridConfig = False
        Me.gdvPricingCode.GridControl = Me.grdPricingCode
        Me.gdvPricingCode.GridInit = Nothing
        Me.gdvPricingCode.Name = "gdvPricingCode"
        Me.gdvPricingCode.OptionsBehavior.Editable = False
        Me.gdvPricingCode.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvPricingCode.OptionsCustomization.AllowFilter = False
        Me.gdvPricingCode.OptionsCustomization.AllowGroup = False
        Me.gdvPricingCode.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvPricingCode.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvPricingCode.OptionsNavigation.UseTabKey = False
        Me.gdvPricingCode.OptionsSelection.EnableAppearanceFocusedCell = False
        Me.gdvPricingCode.OptionsView.ShowGroupPanel = False
        Me.gdvPricingCode.OptionsView.ShowIndicator = False
        Me.gdvPricingCode.ShowBackColourOnSelectedRows = False
        '
        'grdTables
        '
        Me.grdTables.ColourCache = CType(resources.GetObject("grdTables.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        Me.grdTables.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdTables.FieldCalculationObject = Nothing
        Me.grdTables.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdTables.GridColumnInfo = Nothing
        Me.grdTables.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdTables.Location = New System.Drawing.Point(0, 0)
        Me.grdTables.MainView = Me.gdvTables
        Me.grdTables.Name = "grdTables"
        Me.grdTables.NextControl = Nothing
        Me.grdTables.PreviousControl = Nothing
        Me.grdTables.QueryObject = Nothing
        Me.grdTables.ReadOnly = False
        Me.grdTables.SelectFullRow = True
        Me.grdTables.ShowTopRow = CType(0, Long)
        Me.grdTables.Size = New System.Drawing.Size(634, 138)
        Me.grdTables.TabIndex = 53
        Me.grdTables.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvTables})
        '
        'gdvTables
        '
        Me.gdvTables.AllowDetailRowResizing = True
        Me.gdvTables.DontAutoResizeGridConfig = False
        Me.gdvTables.GridControl = Me.grdTables
        Me.gdvTables.GridInit = Nothing
        Me.gdvTables.Name = "gdvTables"
        Me.gdvTables.OptionsBehavior.Editable = False
        Me.gdvTables.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvTables.OptionsCustomization.AllowFilter = False
        Me.gdvTables.OptionsCustomization.AllowGroup = False
        Me.gdvTables.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvTables.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvTables.OptionsNavigation.UseTabKey = False
        Me.gdvTables.OptionsSelection.EnableAppearanceFocusedCell = False
        Me.gdvTables.OptionsView.ShowGroupPanel = False
        Me.gdvTables.OptionsView.ShowIndicator = False
        Me.gdvTables.ShowBackColourOnSelectedRows = False
        '
        'grdEffectiveDate
        '
        Me.grdEffectiveDate.ColourCache = CType(resources.GetObject("grdEffectiveDate.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        Me.grdEffectiveDate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdEffectiveDate.FieldCalculationObject = Nothing
        Me.grdEffectiveDate.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdEffectiveDate.GridColumnInfo = Nothing
        Me.grdEffectiveDate.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdEffectiveDate.Location = New System.Drawing.Point(0, 0)
        Me.grdEffectiveDate.MainView = Me.gdvEffectiveDate
        Me.grdEffectiveDate.Name = "grdEffectiveDate"
        Me.grdEffectiveDate.NextControl = Nothing
        Me.grdEffectiveDate.PreviousControl = Nothing
        Me.grdEffectiveDate.QueryObject = Nothing
        Me.grdEffectiveDate.ReadOnly = False
        Me.grdEffectiveDate.SelectFullRow = True
        Me.grdEffectiveDate.ShowTopRow = CType(0, Long)
        Me.grdEffectiveDate.Size = New System.Drawing.Size(634, 160)
        Me.grdEffectiveDate.TabIndex = 56
        Me.grdEffectiveDate.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvEffectiveDate})
        '
        'gdvEffectiveDate
        '
        Me.gdvEffectiveDate.AllowDetailRowResizing = True
        Me.gdvEffectiveDate.DontAutoResizeGridConfig = False
        Me.gdvEffectiveDate.GridControl = Me.grdEffectiveDate
        Me.gdvEffectiveDate.GridInit = Nothing
        Me.gdvEffectiveDate.Name = "gdvEffectiveDate"
        Me.gdvEffectiveDate.OptionsBehavior.Editable = False
        Me.gdvEffectiveDate.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvEffectiveDate.OptionsCustomization.AllowFilter = False
        Me.gdvEffectiveDate.OptionsCustomization.AllowGroup = False
        Me.gdvEffectiveDate.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvEffectiveDate.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvEffectiveDate.OptionsNavigation.UseTabKey = False
        Me.gdvEffectiveDate.OptionsSelection.EnableAppearanceFocusedCell = False
        Me.gdvEffectiveDate.OptionsView.ShowGroupPanel = False
        Me.gdvEffectiveDate.OptionsView.ShowIndicator = False
        Me.gdvEffectiveDate.ShowBackColourOnSelectedRows = False
        '
        'grdQtyBreak
        '
        Me.grdQtyBreak.ColourCache = CType(resources.GetObject("grdQtyBreak.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        Me.grdQtyBreak.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdQtyBreak.FieldCalculationObject = Nothing
        Me.grdQtyBreak.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdQtyBreak.GridColumnInfo = Nothing
        Me.grdQtyBreak.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdQtyBreak.Location = New System.Drawing.Point(0, 0)
        Me.grdQtyBreak.MainView = Me.gdvQtyBreak
        Me.grdQtyBreak.Name = "grdQtyBreak"
        Me.grdQtyBreak.NextControl = Nothing
        Me.grdQtyBreak.PreviousControl = Nothing
        Me.grdQtyBreak.QueryObject = Nothing
        Me.grdQtyBreak.ReadOnly = False
        Me.grdQtyBreak.SelectFullRow = True
        Me.grdQtyBreak.ShowTopRow = CType(0, Long)
        Me.grdQtyBreak.Size = New System.Drawing.Size(634, 187)
        Me.grdQtyBreak.TabIndex = 2
        Me.grdQtyBreak.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvQtyBreak})
        '
        'gdvQtyBreak
        '
        Me.gdvQtyBreak.AllowDetailRowResizing = True
        Me.gdvQtyBreak.DontAutoResizeGridConfig = False
        Me.gdvQtyBreak.GridControl = Me.grdQtyBreak
        Me.gdvQtyBreak.GridInit = Nothing
        Me.gdvQtyBreak.Name = "gdvQtyBreak"
        Me.gdvQtyBreak.OptionsBehavior.Editable = False
        Me.gdvQtyBreak.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvQtyBreak.OptionsCustomization.AllowFilter = False
        Me.gdvQtyBreak.OptionsCustomization.AllowGroup = False
        Me.gdvQtyBreak.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvQtyBreak.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvQtyBreak.OptionsNavigation.UseTabKey = False
        Me.gdvQtyBreak.OptionsSelection.EnableAppearanceFocusedCell = False
        Me.gdvQtyBreak.OptionsView.ShowGroupPanel = False
        Me.gdvQtyBreak.OptionsView.ShowIndicator = False
        Me.gdvQtyBreak.ShowBackColourOnSelectedRows = False
        '
        'frmPricing_Listing
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(879, 573)
        Me.Controls.Add(Me.splitMain)
        Me.Controls.Add(Me.PanelHeader)
        Me.Controls.Add(Me.pnlExit)
        Me.MinimumSize = New System.Drawing.Size(760, 600)
        Me.Name = "frmPricing_Listing"
        Me.Text = "Pricing Listing"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnlExit.ResumeLayout(False)
        Me.PanelHeader.ResumeLayout(False)
        Me.PanelHeader.PerformLayout()
        Me.splitMain.Panel1.ResumeLayout(False)
        Me.splitMain.Panel2.ResumeLayout(False)
        CType(Me.splitMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitMain.ResumeLayout(False)
        Me.splitTables.Panel1.ResumeLayout(False)
        Me.splitTables.Panel2.ResumeLayout(False)
        CType(Me.splitTables, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitTables.ResumeLayout(False)
        Me.splitPrices.Panel1.ResumeLayout(False)
        Me.splitPrices.Panel2.ResumeLayout(False)
        CType(Me.splitPrices, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitPrices.ResumeLayout(False)
        CType(Me.grdPricingCode, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvPricingCode, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdTables, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvTables, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdEffectiveDate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvEffectiveDate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdQtyBreak, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvQtyBreak, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
