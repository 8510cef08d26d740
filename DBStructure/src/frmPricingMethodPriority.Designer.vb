<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPricingMethodPriority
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

    Friend WithEvents pnlExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents grdPricingMethodPriority As LANTAVIAGrid.XtraDBGrid
    Friend WithEvents gdvPricingMethodPriority As LANTAVIAGrid.XtraDBGridView
    Friend WithEvents btnSave As LANTAVIA_DX_Controls.LANTAVIA_DX_Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPricingMethodPriority))
        Me.btnSave = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.pnlExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.grdPricingMethodPriority = New LANTAVIAGrid.XtraDBGrid()
        Me.gdvPricingMethodPriority = New LANTAVIAGrid.XtraDBGridView()
        Me.pnlExit.SuspendLayout()
        CType(Me.grdPricingMethodPriority, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvPricingMethodPriority, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.pnlExit.Controls.Add(Me.btnExit)
        Me.pnlExit.Controls.Add(Me.btnSave)
        Me.pnlExit.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlExit.Location = New System.Drawing.Point(0, 470)
        Me.pnlExit.Name = "pnlExit"
        Me.pnlExit.Size = New System.Drawing.Size(647, 40)
        Me.pnlExit.TabIndex = 1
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
        'grdPricingMethodPriority
        '
        Me.grdPricingMethodPriority.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.grdPricingMethodPriority.ColourCache = CType(resources.GetObject("grdPricingMethodPriority.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        Me.grdPricingMethodPriority.FieldCalculationObject = Nothing
        Me.grdPricingMethodPriority.GetDataTime = New Decimal(CType({0, 0, 0, 0}, Integer()))
        Me.grdPricingMethodPriority.GridColumnInfo = Nothing
        Me.grdPricingMethodPriority.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdPricingMethodPriority.Location = New System.Drawing.Point(6, 9)
        Me.grdPricingMethodPriority.MainView = Me.gdvPricingMethodPriority
        Me.grdPricingMethodPriority.Name = "grdPricingMethodPriority"
        Me.grdPricingMethodPriority.NextControl = Nothing
        Me.grdPricingMethodPriority.PreviousControl = Nothing
        Me.grdPricingMethodPriority.QueryObject = Nothing
        Me.grdPricingMethodPriority.ReadOnly = False
        Me.grdPricingMethodPriority.ShowTopRow = CType(0, Long)
        Me.grdPricingMethodPriority.Size = New System.Drawing.Size(632, 456)
        Me.grdPricingMethodPriority.TabIndex = 0
        Me.grdPricingMethodPriority.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvPricingMethodPriority})
        '
        'gdvPricingMethodPriority
        '
        Me.gdvPricingMethodPriority.AllowDetailRowResizing = True
        Me.gdvPricingMethodPriority.DontAutoResizeGridConfig = False
        Me.gdvPricingMethodPriority.GridControl = Me.grdPricingMethodPriority
        Me.gdvPricingMethodPriority.GridInit = Nothing
        Me.gdvPricingMethodPriority.Name = "gdvPricingMethodPriority"
        Me.gdvPricingMethodPriority.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvPricingMethodPriority.OptionsCustomization.AllowFilter = False
        Me.gdvPricingMethodPriority.OptionsCustomization.AllowGroup = False
        Me.gdvPricingMethodPriority.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvPricingMethodPriority.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvPricingMethodPriority.OptionsNavigation.UseTabKey = False
        Me.gdvPricingMethodPriority.OptionsView.ShowGroupPanel = False
        Me.gdvPricingMethodPriority.OptionsView.ShowIndicator = False
        Me.gdvPricingMethodPriority.ShowBackColourOnSelectedRows = False
        '
        'frmPricingMethodPriority
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(647, 510)
        Me.Controls.Add(Me.grdPricingMethodPriority)
        Me.Controls.Add(Me.pnlExit)
        Me.MinimumSize = New System.Drawing.Size(655, 544)
        Me.Name = "frmPricingMethodPriority"
        Me.Text = "Pricing Method Priority"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnlExit.ResumeLayout(False)
        CType(Me.grdPricingMethodPriority, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvPricingMethodPriority, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
