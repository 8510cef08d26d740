<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRounding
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
    Friend WithEvents grdRounding As LANTAVIAGrid.XtraDBGrid
    Friend WithEvents gdvRounding As LANTAVIAGrid.XtraDBGridView
    Friend WithEvents btnSave As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRounding))
        pnlExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        btnSave = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        grdRounding = New LANTAVIAGrid.XtraDBGrid()
        gdvRounding = New LANTAVIAGrid.XtraDBGridView()
        pnlExit.SuspendLayout()
        CType(grdRounding, ComponentModel.ISupportInitialize).BeginInit()
        CType(gdvRounding, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' pnlExit
        ' 
        pnlExit.Controls.Add(btnExit)
        pnlExit.Controls.Add(btnSave)
        pnlExit.Dock = DockStyle.Bottom
        pnlExit.Location = New Point(0, 411)
        pnlExit.Name = "pnlExit"
        pnlExit.Size = New Size(616, 40)
        pnlExit.TabIndex = 2
        ' 
        ' btnExit
        ' 
        btnExit.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnExit.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        btnExit.Location = New Point(536, 8)
        btnExit.Name = "btnExit"
        btnExit.Size = New Size(72, 24)
        btnExit.TabIndex = 4
        btnExit.Text = "E&xit"
        ' 
        ' btnSave
        ' 
        btnSave.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnSave.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        btnSave.Location = New Point(451, 8)
        btnSave.Name = "btnSave"
        btnSave.Size = New Size(76, 24)
        btnSave.TabIndex = 3
        btnSave.Text = "&Save"
        ' 
        ' grdRounding
        ' 
        grdRounding.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grdRounding.ColourCache = CType(resources.GetObject("grdRounding.ColourCache"), Dictionary(Of String, Color))
        grdRounding.FieldCalculationObject = Nothing
        grdRounding.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        grdRounding.GridColumnInfo = Nothing
        grdRounding.HeaderForeColor = SystemColors.ControlText
        grdRounding.Location = New Point(5, 5)
        grdRounding.MainView = gdvRounding
        grdRounding.Name = "grdRounding"
        grdRounding.NextControl = Nothing
        grdRounding.PreviousControl = Nothing
        grdRounding.QueryObject = Nothing
        grdRounding.ReadOnly = False
        grdRounding.ShowTopRow = 0L
        grdRounding.Size = New Size(604, 405)
        grdRounding.TabIndex = 3
        grdRounding.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {gdvRounding})
        ' 
        ' gdvRounding
        ' 
        gdvRounding.AllowDetailRowResizing = True
        gdvRounding.DontAutoResizeGridConfig = False
        gdvRounding.GridControl = grdRounding
        gdvRounding.GridInit = Nothing
        gdvRounding.Name = "gdvRounding"
        gdvRounding.OptionsBehavior.FocusLeaveOnTab = True
        gdvRounding.OptionsCustomization.AllowFilter = False
        gdvRounding.OptionsCustomization.AllowGroup = False
        gdvRounding.OptionsCustomization.AllowQuickHideColumns = False
        gdvRounding.OptionsNavigation.EnterMoveNextColumn = True
        gdvRounding.OptionsNavigation.UseTabKey = False
        gdvRounding.OptionsView.ShowGroupPanel = False
        gdvRounding.OptionsView.ShowIndicator = False
        gdvRounding.ShowBackColourOnSelectedRows = False
        ' 
        ' frmRounding
        ' 
        AutoScaleBaseSize = New Size(5, 13)
        ClientSize = New Size(616, 451)
        Controls.Add(grdRounding)
        Controls.Add(pnlExit)
        Name = "frmRounding"
        Text = "Rounding"
        WindowState = FormWindowState.Maximized
        pnlExit.ResumeLayout(False)
        CType(grdRounding, ComponentModel.ISupportInitialize).EndInit()
        CType(gdvRounding, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)

    End Sub

End Class
