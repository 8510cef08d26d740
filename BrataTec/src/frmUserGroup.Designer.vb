<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUserGroup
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim Cls_MachineProfile_UISettings1 As LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings = New LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUserGroup))
        Dim Cls_MachineProfile_UISettings2 As LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings = New LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings()
        Me.tlFunctionGroup = New LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList()
        Me.pnlFunctionGroupButtons = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.btnRemoveFunctGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnAddFunctGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.ImgLstMember = New System.Windows.Forms.ImageList(Me.components)
        Me.chkActive = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.btnSave = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.pnlButtons = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.btnClear = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.Splitter2 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.Splitter1 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.pnlGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.txtManager = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnBrowseManager = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblManager = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.chkTouchScreen = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.btnBrowseUserGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblGroupName = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblDescription = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtGroupName = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.txtDescription = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.pnlFunctionGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.Splitter3 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.pnlMembers = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.tlMembers = New LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList()
        Me.pnlMemberButtons = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.btnRemove = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnAdd = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        CType(Me.tlFunctionGroup, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlFunctionGroupButtons.SuspendLayout()
        Me.pnlButtons.SuspendLayout()
        Me.pnlGroup.SuspendLayout()
        Me.pnlFunctionGroup.SuspendLayout()
        Me.pnlMembers.SuspendLayout()
        CType(Me.tlMembers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlMemberButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlFunctionGroup
        '
        Me.tlFunctionGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlFunctionGroup.Location = New System.Drawing.Point(0, 0)
        Me.tlFunctionGroup.Name = "tlFunctionGroup"
        Me.tlFunctionGroup.Size = New System.Drawing.Size(294, 365)
        Me.tlFunctionGroup.TabIndex = 1
        Cls_MachineProfile_UISettings1.CustomForeColour = System.Drawing.Color.Empty
        Cls_MachineProfile_UISettings1.EnableHotTrack = False
        Cls_MachineProfile_UISettings1.FocusedBackColour = System.Drawing.Color.Empty
        Cls_MachineProfile_UISettings1.FocusedForeColour = System.Drawing.Color.Empty
        Cls_MachineProfile_UISettings1.Font = Nothing
        Cls_MachineProfile_UISettings1.ForeColour = System.Drawing.Color.Empty
        Cls_MachineProfile_UISettings1.HotTrackForeColour = System.Drawing.Color.Empty
        Cls_MachineProfile_UISettings1.MenuWidth = CType(0, Long)
        Cls_MachineProfile_UISettings1.NoPermissionsForeColour = System.Drawing.Color.Empty
        Cls_MachineProfile_UISettings1.ProfileType = Nothing
        Cls_MachineProfile_UISettings1.RowHeight = CType(0, Long)
        Cls_MachineProfile_UISettings1.ShowIcons = False
        Cls_MachineProfile_UISettings1.TreeLevelWidth = 0
        Me.tlFunctionGroup.UISettings = Cls_MachineProfile_UISettings1
        '
        'pnlFunctionGroupButtons
        '
        Me.pnlFunctionGroupButtons.Controls.Add(Me.btnRemoveFunctGroup)
        Me.pnlFunctionGroupButtons.Controls.Add(Me.btnAddFunctGroup)
        Me.pnlFunctionGroupButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlFunctionGroupButtons.Location = New System.Drawing.Point(0, 365)
        Me.pnlFunctionGroupButtons.Name = "pnlFunctionGroupButtons"
        Me.pnlFunctionGroupButtons.Size = New System.Drawing.Size(294, 32)
        Me.pnlFunctionGroupButtons.TabIndex = 2
        '
        'btnRemoveFunctGroup
        '
        Me.btnRemoveFunctGroup.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRemoveFunctGroup.Location = New System.Drawing.Point(85, 4)
        Me.btnRemoveFunctGroup.Name = "btnRemoveFunctGroup"
        Me.btnRemoveFunctGroup.Size = New System.Drawing.Size(72, 24)
        Me.btnRemoveFunctGroup.TabIndex = 1
        Me.btnRemoveFunctGroup.Text = "&Remove"
        '
        'btnAddFunctGroup
        '
        Me.btnAddFunctGroup.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAddFunctGroup.Location = New System.Drawing.Point(7, 4)
        Me.btnAddFunctGroup.Name = "btnAddFunctGroup"
        Me.btnAddFunctGroup.Size = New System.Drawing.Size(72, 24)
        Me.btnAddFunctGroup.TabIndex = 0
        Me.btnAddFunctGroup.Text = "&Add..."
        '
        'ImgLstMember
        '
        Me.ImgLstMember.ImageStream = CType(resources.GetObject("ImgLstMember.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImgLstMember.TransparentColor = System.Drawing.Color.Transparent
        Me.ImgLstMember.Images.SetKeyName(0, "")
        Me.ImgLstMember.Images.SetKeyName(1, "")
        Me.ImgLstMember.Images.SetKeyName(2, "")
        '
        'chkActive
        '
        Me.chkActive.Checked = True
        Me.chkActive.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkActive.Location = New System.Drawing.Point(20, 12)
        Me.chkActive.Name = "chkActive"
        Me.chkActive.Size = New System.Drawing.Size(182, 16)
        Me.chkActive.TabIndex = 3
        Me.chkActive.Text = "Active"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnSave.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnSave.Location = New System.Drawing.Point(465, 8)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(72, 24)
        Me.btnSave.TabIndex = 0
        Me.btnSave.Text = "&Save"
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnExit.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnExit.Location = New System.Drawing.Point(621, 8)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 2
        Me.btnExit.Text = "E&xit"
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnClear)
        Me.pnlButtons.Controls.Add(Me.btnSave)
        Me.pnlButtons.Controls.Add(Me.btnExit)
        Me.pnlButtons.Controls.Add(Me.chkActive)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(0, 488)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Size = New System.Drawing.Size(701, 40)
        Me.pnlButtons.TabIndex = 5
        '
        'btnClear
        '
        Me.btnClear.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClear.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClear.Location = New System.Drawing.Point(543, 8)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(72, 24)
        Me.btnClear.TabIndex = 1
        Me.btnClear.Text = "&Clear"
        '
        'Splitter2
        '
        Me.Splitter2.Dock = System.Windows.Forms.DockStyle.Right
        Me.Splitter2.Enabled = False
        Me.Splitter2.Location = New System.Drawing.Point(693, 0)
        Me.Splitter2.Name = "Splitter2"
        Me.Splitter2.Size = New System.Drawing.Size(8, 488)
        Me.Splitter2.TabIndex = 3
        Me.Splitter2.TabStop = False
        '
        'Splitter1
        '
        Me.Splitter1.Enabled = False
        Me.Splitter1.Location = New System.Drawing.Point(0, 0)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(8, 488)
        Me.Splitter1.TabIndex = 0
        Me.Splitter1.TabStop = False
        '
        'pnlGroup
        '
        Me.pnlGroup.Controls.Add(Me.txtManager)
        Me.pnlGroup.Controls.Add(Me.lblManager)
        Me.pnlGroup.Controls.Add(Me.btnBrowseManager)
        Me.pnlGroup.Controls.Add(Me.chkTouchScreen)
        Me.pnlGroup.Controls.Add(Me.btnBrowseUserGroup)
        Me.pnlGroup.Controls.Add(Me.lblGroupName)
        Me.pnlGroup.Controls.Add(Me.lblDescription)
        Me.pnlGroup.Controls.Add(Me.txtGroupName)
        Me.pnlGroup.Controls.Add(Me.txtDescription)
        Me.pnlGroup.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlGroup.Location = New System.Drawing.Point(8, 0)
        Me.pnlGroup.Name = "pnlGroup"
        Me.pnlGroup.Size = New System.Drawing.Size(685, 91)
        Me.pnlGroup.TabIndex = 1
        '
        'txtManager
        '
        Me.txtManager.AlwaysExactMatch = False
        Me.txtManager.BrowseButton = Me.btnBrowseManager
        Me.txtManager.BrowseButtonExist = True
        Me.txtManager.Code = ""
        Me.txtManager.Description = ""
        Me.txtManager.DetailsObject = Nothing
        Me.txtManager.DisableMoveToNextField = False
        Me.txtManager.DoNotBrowseEmpty = False
        Me.txtManager.ID = CType(0, Long)
        Me.txtManager.ImageBrowseButton = Nothing
        Me.txtManager.Location = New System.Drawing.Point(112, 58)
        Me.txtManager.MaxLength = 20
        Me.txtManager.MenuName = "mnuUserListbox"
        Me.txtManager.MinLength = 0
        Me.txtManager.Mode = LANTAVIA_DX_Controls.DisplayMode.Code
        Me.txtManager.Name = "txtManager"
        Me.txtManager.NumericValue = 0R
        Me.txtManager.ParamName = ""
        Me.txtManager.Required = False
        Me.txtManager.SearchField1Value = ""
        Me.txtManager.SearchField2Value = ""
        Me.txtManager.ShowButtonTooltip = False
        Me.txtManager.Size = New System.Drawing.Size(200, 20)
        Me.txtManager.SuppressLookup = False
        Me.txtManager.TabIndex = 7
        '
        'btnBrowseManager
        '
        Me.btnBrowseManager.Location = New System.Drawing.Point(321, 58)
        Me.btnBrowseManager.Name = "btnBrowseManager"
        Me.btnBrowseManager.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseManager.TabIndex = 8
        Me.btnBrowseManager.Text = "..."
        '
        'lblManager
        '
        Me.lblManager.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblManager.Location = New System.Drawing.Point(7, 58)
        Me.lblManager.Name = "lblManager"
        Me.lblManager.Size = New System.Drawing.Size(97, 20)
        Me.lblManager.TabIndex = 6
        Me.lblManager.Text = "Manager"
        Me.lblManager.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkTouchScreen
        '
        Me.chkTouchScreen.Location = New System.Drawing.Point(387, 32)
        Me.chkTouchScreen.Name = "chkTouchScreen"
        Me.chkTouchScreen.Size = New System.Drawing.Size(248, 20)
        Me.chkTouchScreen.TabIndex = 5
        Me.chkTouchScreen.Text = "Touch Screen features"
        '
        'btnBrowseUserGroup
        '
        Me.btnBrowseUserGroup.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBrowseUserGroup.Location = New System.Drawing.Point(321, 9)
        Me.btnBrowseUserGroup.Name = "btnBrowseUserGroup"
        Me.btnBrowseUserGroup.Size = New System.Drawing.Size(23, 19)
        Me.btnBrowseUserGroup.TabIndex = 2
        Me.btnBrowseUserGroup.Text = "..."
        '
        'lblGroupName
        '
        Me.lblGroupName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblGroupName.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblGroupName.Location = New System.Drawing.Point(26, 8)
        Me.lblGroupName.Name = "lblGroupName"
        Me.lblGroupName.Size = New System.Drawing.Size(80, 24)
        Me.lblGroupName.TabIndex = 0
        Me.lblGroupName.Text = "Group name"
        Me.lblGroupName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblDescription
        '
        Me.lblDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblDescription.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblDescription.Location = New System.Drawing.Point(24, 32)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(80, 24)
        Me.lblDescription.TabIndex = 3
        Me.lblDescription.Text = "Description"
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtGroupName
        '
        Me.txtGroupName.AlwaysExactMatch = False
        Me.txtGroupName.BrowseButton = Nothing
        Me.txtGroupName.BrowseButtonExist = True
        Me.txtGroupName.Code = ""
        Me.txtGroupName.Description = ""
        Me.txtGroupName.DetailsObject = Nothing
        Me.txtGroupName.DisableMoveToNextField = False
        Me.txtGroupName.DoNotBrowseEmpty = False
        Me.txtGroupName.ID = CType(0, Long)
        Me.txtGroupName.ImageBrowseButton = Nothing
        Me.txtGroupName.Location = New System.Drawing.Point(112, 8)
        Me.txtGroupName.MaxLength = 250
        Me.txtGroupName.MenuName = "mnuusergroup_listbox"
        Me.txtGroupName.MinLength = 0
        Me.txtGroupName.Mode = LANTAVIA_DX_Controls.DisplayMode.Description
        Me.txtGroupName.Name = "txtGroupName"
        Me.txtGroupName.NumericValue = 0R
        Me.txtGroupName.ParamName = ""
        Me.txtGroupName.Required = False
        Me.txtGroupName.SearchField1Value = ""
        Me.txtGroupName.SearchField2Value = ""
        Me.txtGroupName.ShowButtonTooltip = False
        Me.txtGroupName.Size = New System.Drawing.Size(200, 20)
        Me.txtGroupName.SuppressLookup = False
        Me.txtGroupName.TabIndex = 1
        '
        'txtDescription
        '
        Me.txtDescription.Location = New System.Drawing.Point(112, 32)
        Me.txtDescription.MaxLength = 250
        Me.txtDescription.MinLength = 0
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Required = False
        Me.txtDescription.Size = New System.Drawing.Size(232, 20)
        Me.txtDescription.TabIndex = 4
        '
        'pnlFunctionGroup
        '
        Me.pnlFunctionGroup.Controls.Add(Me.tlFunctionGroup)
        Me.pnlFunctionGroup.Controls.Add(Me.pnlFunctionGroupButtons)
        Me.pnlFunctionGroup.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlFunctionGroup.Location = New System.Drawing.Point(8, 91)
        Me.pnlFunctionGroup.Name = "pnlFunctionGroup"
        Me.pnlFunctionGroup.Size = New System.Drawing.Size(294, 397)
        Me.pnlFunctionGroup.TabIndex = 3
        '
        'Splitter3
        '
        Me.Splitter3.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Flat
        Me.Splitter3.Location = New System.Drawing.Point(302, 91)
        Me.Splitter3.Name = "Splitter3"
        Me.Splitter3.Size = New System.Drawing.Size(8, 397)
        Me.Splitter3.TabIndex = 2
        Me.Splitter3.TabStop = False
        '
        'pnlMembers
        '
        Me.pnlMembers.Controls.Add(Me.tlMembers)
        Me.pnlMembers.Controls.Add(Me.pnlMemberButtons)
        Me.pnlMembers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMembers.Location = New System.Drawing.Point(310, 91)
        Me.pnlMembers.Name = "pnlMembers"
        Me.pnlMembers.Size = New System.Drawing.Size(383, 397)
        Me.pnlMembers.TabIndex = 4
        '
        'tlMembers
        '
        Me.tlMembers.AllowDrop = True
        Me.tlMembers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlMembers.Location = New System.Drawing.Point(0, 0)
        Me.tlMembers.Name = "tlMembers"
        Me.tlMembers.Size = New System.Drawing.Size(383, 365)
        Me.tlMembers.TabIndex = 1
        Cls_MachineProfile_UISettings2.CustomForeColour = System.Drawing.Color.Empty
        Cls_MachineProfile_UISettings2.EnableHotTrack = False
        Cls_MachineProfile_UISettings2.FocusedBackColour = System.Drawing.Color.Empty
        Cls_MachineProfile_UISettings2.FocusedForeColour = System.Drawing.Color.Empty
        Cls_MachineProfile_UISettings2.Font = Nothing
        Cls_MachineProfile_UISettings2.ForeColour = System.Drawing.Color.Empty
        Cls_MachineProfile_UISettings2.HotTrackForeColour = System.Drawing.Color.Empty
        Cls_MachineProfile_UISettings2.MenuWidth = CType(0, Long)
        Cls_MachineProfile_UISettings2.NoPermissionsForeColour = System.Drawing.Color.Empty
        Cls_MachineProfile_UISettings2.ProfileType = Nothing
        Cls_MachineProfile_UISettings2.RowHeight = CType(0, Long)
        Cls_MachineProfile_UISettings2.ShowIcons = False
        Cls_MachineProfile_UISettings2.TreeLevelWidth = 0
        Me.tlMembers.UISettings = Cls_MachineProfile_UISettings2
        '
        'pnlMemberButtons
        '
        Me.pnlMemberButtons.Controls.Add(Me.btnRemove)
        Me.pnlMemberButtons.Controls.Add(Me.btnAdd)
        Me.pnlMemberButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlMemberButtons.Location = New System.Drawing.Point(0, 365)
        Me.pnlMemberButtons.Name = "pnlMemberButtons"
        Me.pnlMemberButtons.Size = New System.Drawing.Size(383, 32)
        Me.pnlMemberButtons.TabIndex = 2
        '
        'btnRemove
        '
        Me.btnRemove.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRemove.Location = New System.Drawing.Point(85, 4)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(72, 24)
        Me.btnRemove.TabIndex = 1
        Me.btnRemove.Text = "&Remove"
        '
        'btnAdd
        '
        Me.btnAdd.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAdd.Location = New System.Drawing.Point(7, 4)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(72, 24)
        Me.btnAdd.TabIndex = 0
        Me.btnAdd.Text = "&Add..."
        '
        'frmUserGroup
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(701, 528)
        Me.Controls.Add(Me.pnlMembers)
        Me.Controls.Add(Me.Splitter3)
        Me.Controls.Add(Me.pnlFunctionGroup)
        Me.Controls.Add(Me.pnlGroup)
        Me.Controls.Add(Me.Splitter2)
        Me.Controls.Add(Me.Splitter1)
        Me.Controls.Add(Me.pnlButtons)
        Me.Name = "frmUserGroup"
        Me.Text = "User Group"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.tlFunctionGroup, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlFunctionGroupButtons.ResumeLayout(False)
        Me.pnlButtons.ResumeLayout(False)
        Me.pnlGroup.ResumeLayout(False)
        Me.pnlGroup.PerformLayout()
        Me.pnlFunctionGroup.ResumeLayout(False)
        Me.pnlMembers.ResumeLayout(False)
        CType(Me.tlMembers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlMemberButtons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnSave As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents chkActive As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents ImgLstMember As System.Windows.Forms.ImageList
    Friend WithEvents btnRemoveFunctGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnAddFunctGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents Splitter2 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents Splitter1 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents tlFunctionGroup As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList
    Friend WithEvents pnlFunctionGroupButtons As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents pnlButtons As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents pnlGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents btnBrowseUserGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblGroupName As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblDescription As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtGroupName As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents txtDescription As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents pnlFunctionGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents Splitter3 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents pnlMembers As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents tlMembers As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList
    Friend WithEvents pnlMemberButtons As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents btnRemove As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnAdd As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnClear As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents chkTouchScreen As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents txtManager As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseManager As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblManager As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
End Class
