Partial Class frmPriceLevel
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents pnlExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents chkActive As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents lblLastUpdatedDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblLastUpdated As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents grdPriceLevel As LANTAVIAGrid.XtraDBGrid
    Friend WithEvents gdvPriceLevel As LANTAVIAGrid.XtraDBGridView
    Friend WithEvents btnSave As LANTAVIA_DX_Controls.LANTAVIA_DX_Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPriceLevel))
        Me.btnSave = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.pnlExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.chkActive = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.lblLastUpdatedDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblLastUpdated = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.grdPriceLevel = New LANTAVIAGrid.XtraDBGrid()
        Me.gdvPriceLevel = New LANTAVIAGrid.XtraDBGridView()
        Me.pnlExit.SuspendLayout()
        CType(Me.grdPriceLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvPriceLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Location = New System.Drawing.Point(482, 8)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(76, 24)
        Me.btnSave.TabIndex = 3
        Me.btnSave.Text = "&Save"
        '
        'pnlExit
        '
        Me.pnlExit.Controls.Add(Me.chkActive)
        Me.pnlExit.Controls.Add(Me.lblLastUpdatedDate)
        Me.pnlExit.Controls.Add(Me.lblLastUpdated)
        Me.pnlExit.Controls.Add(Me.btnExit)
        Me.pnlExit.Controls.Add(Me.btnSave)
        Me.pnlExit.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlExit.Location = New System.Drawing.Point(0, 470)
        Me.pnlExit.Name = "pnlExit"
        Me.pnlExit.Size = New System.Drawing.Size(647, 40)
        Me.pnlExit.TabIndex = 1
        '
        'chkActive
        '
        Me.chkActive.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkActive.Checked = True
        Me.chkActive.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkActive.Location = New System.Drawing.Point(16, 8)
        Me.chkActive.Name = "chkActive"
        Me.chkActive.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkActive.Size = New System.Drawing.Size(56, 24)
        Me.chkActive.TabIndex = 0
        Me.chkActive.TabStop = False
        Me.chkActive.Text = "Active"
        '
        'lblLastUpdatedDate
        '
        Me.lblLastUpdatedDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLastUpdatedDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblLastUpdatedDate.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblLastUpdatedDate.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblLastUpdatedDate.Location = New System.Drawing.Point(184, 8)
        Me.lblLastUpdatedDate.Name = "lblLastUpdatedDate"
        Me.lblLastUpdatedDate.Size = New System.Drawing.Size(184, 24)
        Me.lblLastUpdatedDate.TabIndex = 2
        Me.lblLastUpdatedDate.Tag = "DATE_AndTime"
        Me.lblLastUpdatedDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLastUpdated
        '
        Me.lblLastUpdated.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLastUpdated.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblLastUpdated.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblLastUpdated.Location = New System.Drawing.Point(88, 8)
        Me.lblLastUpdated.Name = "lblLastUpdated"
        Me.lblLastUpdated.Size = New System.Drawing.Size(72, 24)
        Me.lblLastUpdated.TabIndex = 1
        Me.lblLastUpdated.Text = "Last Updated"
        Me.lblLastUpdated.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Location = New System.Drawing.Point(567, 8)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 4
        Me.btnExit.Text = "E&xit"
        '
        'grdPriceLevel
        '
        Me.grdPriceLevel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdPriceLevel.ColourCache = CType(resources.GetObject("grdPriceLevel.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        Me.grdPriceLevel.FieldCalculationObject = Nothing
        Me.grdPriceLevel.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdPriceLevel.GridColumnInfo = Nothing
        Me.grdPriceLevel.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdPriceLevel.Location = New System.Drawing.Point(6, 9)
        Me.grdPriceLevel.MainView = Me.gdvPriceLevel
        Me.grdPriceLevel.Name = "grdPriceLevel"
        Me.grdPriceLevel.NextControl = Nothing
        Me.grdPriceLevel.PreviousControl = Nothing
        Me.grdPriceLevel.QueryObject = Nothing
        Me.grdPriceLevel.ReadOnly = False
        Me.grdPriceLevel.ShowTopRow = CType(0, Long)
        Me.grdPriceLevel.Size = New System.Drawing.Size(632, 456)
        Me.grdPriceLevel.TabIndex = 2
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
        'frmPriceLevel
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(647, 510)
        Me.Controls.Add(Me.grdPriceLevel)
        Me.Controls.Add(Me.pnlExit)
        Me.MinimumSize = New System.Drawing.Size(655, 544)
        Me.Name = "frmPriceLevel"
        Me.Text = "Price Levels"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnlExit.ResumeLayout(False)
        CType(Me.grdPriceLevel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvPriceLevel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
