<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFunction
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnCancel As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents Splitter1 As LANTAVIA_DX_Controls.LANTAVIA_DX_Splitter
    Friend WithEvents Splitter2 As LANTAVIA_DX_Controls.LANTAVIA_DX_Splitter
    Friend WithEvents pnlButtons As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents pnlMoveButtons As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents btnSave As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnMoveLeft As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnMoveUp As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnMoveDown As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnMoveRight As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblMovement As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents trvFunctions As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFunction))
        Dim cls_MachineProfile_UISettings1 As LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings = New LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings()
        Me.pnlButtons = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.btnSave = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnCancel = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.pnlMoveButtons = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.lblMovement = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnMoveLeft = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnMoveUp = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnMoveDown = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnMoveRight = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.Splitter1 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Splitter()
        Me.Splitter2 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Splitter()
        Me.trvFunctions = New LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList()
        CType(Me.pnlButtons, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlButtons.SuspendLayout()
        CType(Me.pnlMoveButtons, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlMoveButtons.SuspendLayout()
        CType(Me.trvFunctions, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnSave)
        Me.pnlButtons.Controls.Add(Me.btnExit)
        Me.pnlButtons.Controls.Add(Me.btnCancel)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(0, 276)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Size = New System.Drawing.Size(472, 38)
        Me.pnlButtons.TabIndex = 4
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSave.Location = New System.Drawing.Point(259, 6)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(66, 25)
        Me.btnSave.TabIndex = 0
        Me.btnSave.Text = "&Save"
        Me.btnSave.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnSave.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnExit.Location = New System.Drawing.Point(399, 6)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(66, 25)
        Me.btnExit.TabIndex = 2
        Me.btnExit.Text = "E&xit"
        Me.btnExit.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnExit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCancel.Location = New System.Drawing.Point(329, 6)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(66, 25)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'pnlMoveButtons
        '
        Me.pnlMoveButtons.Controls.Add(Me.lblMovement)
        Me.pnlMoveButtons.Controls.Add(Me.btnMoveLeft)
        Me.pnlMoveButtons.Controls.Add(Me.btnMoveUp)
        Me.pnlMoveButtons.Controls.Add(Me.btnMoveDown)
        Me.pnlMoveButtons.Controls.Add(Me.btnMoveRight)
        Me.pnlMoveButtons.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlMoveButtons.Location = New System.Drawing.Point(378, 0)
        Me.pnlMoveButtons.Name = "pnlMoveButtons"
        Me.pnlMoveButtons.Size = New System.Drawing.Size(94, 276)
        Me.pnlMoveButtons.TabIndex = 3
        '
        'lblMovement
        '
        Me.lblMovement.Appearance.Options.UseTextOptions = True
        Me.lblMovement.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.lblMovement.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblMovement.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.lblMovement.Image = Nothing
        Me.lblMovement.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblMovement.Location = New System.Drawing.Point(6, 5)
        Me.lblMovement.Name = "lblMovement"
        Me.lblMovement.Size = New System.Drawing.Size(83, 23)
        Me.lblMovement.TabIndex = 23
        Me.lblMovement.Text = "Move Elements"
        Me.lblMovement.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnMoveLeft
        '
        Me.btnMoveLeft.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnMoveLeft.ImageOptions.Image = CType(resources.GetObject("btnMoveLeft.ImageOptions.Image"), System.Drawing.Image)
        Me.btnMoveLeft.Location = New System.Drawing.Point(2, 48)
        Me.btnMoveLeft.Name = "btnMoveLeft"
        Me.btnMoveLeft.Size = New System.Drawing.Size(30, 27)
        Me.btnMoveLeft.TabIndex = 21
        Me.btnMoveLeft.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnMoveLeft.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'btnMoveUp
        '
        Me.btnMoveUp.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnMoveUp.ImageOptions.Image = CType(resources.GetObject("btnMoveUp.ImageOptions.Image"), System.Drawing.Image)
        Me.btnMoveUp.Location = New System.Drawing.Point(32, 34)
        Me.btnMoveUp.Name = "btnMoveUp"
        Me.btnMoveUp.Size = New System.Drawing.Size(30, 27)
        Me.btnMoveUp.TabIndex = 22
        Me.btnMoveUp.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnMoveUp.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'btnMoveDown
        '
        Me.btnMoveDown.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnMoveDown.ImageOptions.Image = CType(resources.GetObject("btnMoveDown.ImageOptions.Image"), System.Drawing.Image)
        Me.btnMoveDown.Location = New System.Drawing.Point(32, 62)
        Me.btnMoveDown.Name = "btnMoveDown"
        Me.btnMoveDown.Size = New System.Drawing.Size(30, 27)
        Me.btnMoveDown.TabIndex = 19
        Me.btnMoveDown.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnMoveDown.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'btnMoveRight
        '
        Me.btnMoveRight.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnMoveRight.ImageOptions.Image = CType(resources.GetObject("btnMoveRight.ImageOptions.Image"), System.Drawing.Image)
        Me.btnMoveRight.Location = New System.Drawing.Point(62, 48)
        Me.btnMoveRight.Name = "btnMoveRight"
        Me.btnMoveRight.Size = New System.Drawing.Size(30, 27)
        Me.btnMoveRight.TabIndex = 20
        Me.btnMoveRight.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnMoveRight.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'Splitter1
        '
        Me.Splitter1.Enabled = False
        Me.Splitter1.Location = New System.Drawing.Point(0, 0)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(8, 276)
        Me.Splitter1.TabIndex = 0
        Me.Splitter1.TabStop = False
        '
        'Splitter2
        '
        Me.Splitter2.Dock = System.Windows.Forms.DockStyle.Right
        Me.Splitter2.Enabled = False
        Me.Splitter2.Location = New System.Drawing.Point(370, 0)
        Me.Splitter2.Name = "Splitter2"
        Me.Splitter2.Size = New System.Drawing.Size(8, 276)
        Me.Splitter2.TabIndex = 2
        Me.Splitter2.TabStop = False
        '
        'trvFunctions
        '
        Me.trvFunctions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.trvFunctions.Location = New System.Drawing.Point(8, 0)
        Me.trvFunctions.Name = "trvFunctions"
        Me.trvFunctions.Size = New System.Drawing.Size(362, 276)
        Me.trvFunctions.TabIndex = 1
        cls_MachineProfile_UISettings1.CustomForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings1.EnableHotTrack = False
        cls_MachineProfile_UISettings1.FocusedBackColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings1.FocusedForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings1.Font = Nothing
        cls_MachineProfile_UISettings1.ForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings1.HotTrackForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings1.MenuWidth = CType(0, Long)
        cls_MachineProfile_UISettings1.NoPermissionsForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings1.ProfileType = Nothing
        cls_MachineProfile_UISettings1.RowHeight = CType(0, Long)
        cls_MachineProfile_UISettings1.ShowIcons = False
        cls_MachineProfile_UISettings1.TreeLevelWidth = 0
        Me.trvFunctions.UISettings = cls_MachineProfile_UISettings1
        '
        'frmFunction
        '
        Me.Appearance.Options.UseFont = True
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(472, 314)
        Me.Controls.Add(Me.trvFunctions)
        Me.Controls.Add(Me.Splitter2)
        Me.Controls.Add(Me.Splitter1)
        Me.Controls.Add(Me.pnlMoveButtons)
        Me.Controls.Add(Me.pnlButtons)
        Me.MinimumSize = New System.Drawing.Size(474, 346)
        Me.Name = "frmFunction"
        Me.Text = "Function"
        Me.Theme = LANTAVIA_DX_Controls.enumTheme.AfterGlass
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.pnlButtons, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlButtons.ResumeLayout(False)
        CType(Me.pnlMoveButtons, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlMoveButtons.ResumeLayout(False)
        CType(Me.trvFunctions, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
