<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFunctionUsers
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFunctionUsers))
        Dim cls_MachineProfile_UISettings5 As LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings = New LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings()
        Dim cls_MachineProfile_UISettings6 As LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings = New LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings()
        Dim cls_MachineProfile_UISettings7 As LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings = New LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings()
        Me.lblFunction = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnBrowseFunction = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.txtFunction = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.pnButtons = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.btnClear = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.ImgLstMember = New System.Windows.Forms.ImageList(Me.components)
        Me.trvFunctionGroups = New LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList()
        Me.trvUserGroups = New LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList()
        Me.trvUsers = New LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList()
        Me.TablePanel1 = New DevExpress.Utils.Layout.TablePanel()
        Me.pnButtons.SuspendLayout()
        CType(Me.trvFunctionGroups, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.trvUserGroups, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.trvUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TablePanel1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TablePanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblFunction
        '
        Me.lblFunction.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblFunction.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblFunction.Location = New System.Drawing.Point(12, 9)
        Me.lblFunction.Name = "lblFunction"
        Me.lblFunction.Size = New System.Drawing.Size(64, 20)
        Me.lblFunction.TabIndex = 3
        Me.lblFunction.Text = "Function"
        Me.lblFunction.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseFunction
        '
        Me.btnBrowseFunction.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBrowseFunction.Location = New System.Drawing.Point(289, 9)
        Me.btnBrowseFunction.Name = "btnBrowseFunction"
        Me.btnBrowseFunction.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseFunction.TabIndex = 5
        Me.btnBrowseFunction.Text = "..."
        Me.btnBrowseFunction.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtFunction
        '
        Me.txtFunction.AlwaysExactMatch = False
        Me.txtFunction.BrowseButton = Me.btnBrowseFunction
        Me.txtFunction.BrowseButtonExist = True
        Me.txtFunction.Code = ""
        Me.txtFunction.Description = ""
        Me.txtFunction.DetailsObject = Nothing
        Me.txtFunction.DisableMoveToNextField = False
        Me.txtFunction.DoNotBrowseEmpty = False
        Me.txtFunction.ID = CType(0, Long)
        Me.txtFunction.ImageBrowseButton = Nothing
        Me.txtFunction.Location = New System.Drawing.Point(82, 9)
        Me.txtFunction.MaxLength = 250
        Me.txtFunction.MenuName = "mnuFunction_Listbox"
        Me.txtFunction.MinLength = 0
        Me.txtFunction.Mode = LANTAVIA_DX_Controls.DisplayMode.Search
        Me.txtFunction.Name = "txtFunction"
        Me.txtFunction.NumericValue = 0.0R
        Me.txtFunction.ParamName = ""
        Me.txtFunction.Required = False
        Me.txtFunction.SearchField1Value = ""
        Me.txtFunction.SearchField2Value = ""
        Me.txtFunction.ShowButtonTooltip = False
        Me.txtFunction.Size = New System.Drawing.Size(202, 20)
        Me.txtFunction.SuppressLookup = False
        Me.txtFunction.TabIndex = 4
        '
        'pnButtons
        '
        Me.pnButtons.Controls.Add(Me.btnClear)
        Me.pnButtons.Controls.Add(Me.btnExit)
        Me.pnButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnButtons.Location = New System.Drawing.Point(0, 404)
        Me.pnButtons.Name = "pnButtons"
        Me.pnButtons.Size = New System.Drawing.Size(865, 40)
        Me.pnButtons.TabIndex = 6
        '
        'btnClear
        '
        Me.btnClear.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClear.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClear.Location = New System.Drawing.Point(708, 8)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(72, 24)
        Me.btnClear.TabIndex = 1
        Me.btnClear.Text = "&Clear"
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnExit.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnExit.Location = New System.Drawing.Point(785, 8)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 2
        Me.btnExit.Text = "E&xit"
        '
        'ImgLstMember
        '
        Me.ImgLstMember.ImageStream = CType(resources.GetObject("ImgLstMember.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImgLstMember.TransparentColor = System.Drawing.Color.Transparent
        Me.ImgLstMember.Images.SetKeyName(0, "")
        Me.ImgLstMember.Images.SetKeyName(1, "")
        Me.ImgLstMember.Images.SetKeyName(2, "")
        '
        'trvFunctionGroups
        '
        Me.TablePanel1.SetColumn(Me.trvFunctionGroups, 1)
        Me.trvFunctionGroups.Dock = System.Windows.Forms.DockStyle.Fill
        Me.trvFunctionGroups.Location = New System.Drawing.Point(301, 3)
        Me.trvFunctionGroups.Name = "trvFunctionGroups"
        Me.TablePanel1.SetRow(Me.trvFunctionGroups, 0)
        Me.trvFunctionGroups.Size = New System.Drawing.Size(265, 335)
        Me.trvFunctionGroups.TabIndex = 56
        cls_MachineProfile_UISettings5.CustomForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings5.EnableHotTrack = False
        cls_MachineProfile_UISettings5.FocusedBackColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings5.FocusedForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings5.Font = Nothing
        cls_MachineProfile_UISettings5.ForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings5.HotTrackForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings5.MenuWidth = CType(0, Long)
        cls_MachineProfile_UISettings5.NoPermissionsForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings5.ProfileType = Nothing
        cls_MachineProfile_UISettings5.RowHeight = CType(0, Long)
        cls_MachineProfile_UISettings5.ShowIcons = False
        cls_MachineProfile_UISettings5.TreeLevelWidth = 0
        Me.trvFunctionGroups.UISettings = cls_MachineProfile_UISettings5
        '
        'trvUserGroups
        '
        Me.TablePanel1.SetColumn(Me.trvUserGroups, 2)
        Me.trvUserGroups.Dock = System.Windows.Forms.DockStyle.Fill
        Me.trvUserGroups.Location = New System.Drawing.Point(573, 3)
        Me.trvUserGroups.Name = "trvUserGroups"
        Me.TablePanel1.SetRow(Me.trvUserGroups, 0)
        Me.trvUserGroups.Size = New System.Drawing.Size(265, 335)
        Me.trvUserGroups.TabIndex = 56
        cls_MachineProfile_UISettings6.CustomForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings6.EnableHotTrack = False
        cls_MachineProfile_UISettings6.FocusedBackColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings6.FocusedForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings6.Font = Nothing
        cls_MachineProfile_UISettings6.ForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings6.HotTrackForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings6.MenuWidth = CType(0, Long)
        cls_MachineProfile_UISettings6.NoPermissionsForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings6.ProfileType = Nothing
        cls_MachineProfile_UISettings6.RowHeight = CType(0, Long)
        cls_MachineProfile_UISettings6.ShowIcons = False
        cls_MachineProfile_UISettings6.TreeLevelWidth = 0
        Me.trvUserGroups.UISettings = cls_MachineProfile_UISettings6
        '
        'trvUsers
        '
        Me.TablePanel1.SetColumn(Me.trvUsers, 0)
        Me.trvUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.trvUsers.Location = New System.Drawing.Point(3, 3)
        Me.trvUsers.Name = "trvUsers"
        Me.TablePanel1.SetRow(Me.trvUsers, 0)
        Me.trvUsers.Size = New System.Drawing.Size(292, 335)
        Me.trvUsers.TabIndex = 54
        cls_MachineProfile_UISettings7.CustomForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings7.EnableHotTrack = False
        cls_MachineProfile_UISettings7.FocusedBackColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings7.FocusedForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings7.Font = Nothing
        cls_MachineProfile_UISettings7.ForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings7.HotTrackForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings7.MenuWidth = CType(0, Long)
        cls_MachineProfile_UISettings7.NoPermissionsForeColour = System.Drawing.Color.Empty
        cls_MachineProfile_UISettings7.ProfileType = Nothing
        cls_MachineProfile_UISettings7.RowHeight = CType(0, Long)
        cls_MachineProfile_UISettings7.ShowIcons = False
        cls_MachineProfile_UISettings7.TreeLevelWidth = 0
        Me.trvUsers.UISettings = cls_MachineProfile_UISettings7
        '
        'TablePanel1
        '
        Me.TablePanel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TablePanel1.Columns.AddRange(New DevExpress.Utils.Layout.TablePanelColumn() {New DevExpress.Utils.Layout.TablePanelColumn(DevExpress.Utils.Layout.TablePanelEntityStyle.Relative, 55.0!), New DevExpress.Utils.Layout.TablePanelColumn(DevExpress.Utils.Layout.TablePanelEntityStyle.Relative, 50.0!), New DevExpress.Utils.Layout.TablePanelColumn(DevExpress.Utils.Layout.TablePanelEntityStyle.Relative, 50.0!)})
        Me.TablePanel1.Controls.Add(Me.trvUsers)
        Me.TablePanel1.Controls.Add(Me.trvUserGroups)
        Me.TablePanel1.Controls.Add(Me.trvFunctionGroups)
        Me.TablePanel1.Location = New System.Drawing.Point(12, 48)
        Me.TablePanel1.Name = "TablePanel1"
        Me.TablePanel1.Rows.AddRange(New DevExpress.Utils.Layout.TablePanelRow() {New DevExpress.Utils.Layout.TablePanelRow(DevExpress.Utils.Layout.TablePanelEntityStyle.Absolute, 26.0!)})
        Me.TablePanel1.Size = New System.Drawing.Size(841, 341)
        Me.TablePanel1.TabIndex = 57
        '
        'frmFunctionUsers
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(865, 444)
        Me.Controls.Add(Me.TablePanel1)
        Me.Controls.Add(Me.pnButtons)
        Me.Controls.Add(Me.lblFunction)
        Me.Controls.Add(Me.btnBrowseFunction)
        Me.Controls.Add(Me.txtFunction)
        Me.Name = "frmFunctionUsers"
        Me.Text = "Function Users"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnButtons.ResumeLayout(False)
        CType(Me.trvFunctionGroups, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.trvUserGroups, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.trvUsers, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TablePanel1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TablePanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblFunction As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnBrowseFunction As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtFunction As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents pnButtons As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents trvFunctionGroups As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList
    Friend WithEvents ImgLstMember As System.Windows.Forms.ImageList
    Friend WithEvents trvUserGroups As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList
    Friend WithEvents btnClear As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents trvUsers As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList
    Friend WithEvents TablePanel1 As DevExpress.Utils.Layout.TablePanel
End Class
