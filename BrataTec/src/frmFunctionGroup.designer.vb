<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFunctionGroup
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
    Friend WithEvents txtDescription As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents lblDescription As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnSave As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtGroupName As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents lblGroupName As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents chkActive As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents btnBrowseFunctionGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnRemoveUserGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnAddUserGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents ImgLstMember As System.Windows.Forms.ImageList
    Friend WithEvents ImgTickUntick As System.Windows.Forms.ImageList
    Friend WithEvents pnTab As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents pnButtons As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents Panel1 As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents pnlAddRemove As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents pnlUserGroups As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents pnlFunctions As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents tlLANTAVIAFunctions As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList
    Friend WithEvents tlUserGroup As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList
    Friend WithEvents SplitContainer1 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents tlClientFunctions As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList
    Friend WithEvents SplitContainer2 As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents lblNodeInformation As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnClear As LANTAVIA_DX_Controls.LANTAVIA_DX_Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFunctionGroup))
        Dim TreeListUISettings4 As LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings = New LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings()
        Dim TreeListUISettings1 As LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings = New LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings()
        Dim TreeListUISettings2 As LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings = New LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings()
        Me.ImgTickUntick = New System.Windows.Forms.ImageList(Me.components)
        Me.ImgLstMember = New System.Windows.Forms.ImageList(Me.components)
        Me.pnlAddRemove = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.btnRemoveUserGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnAddUserGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.Panel1 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.lblGroupName = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnBrowseFunctionGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.txtGroupName = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.lblDescription = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtDescription = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.chkActive = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.btnSave = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.pnButtons = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.btnClear = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblNodeInformation = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.pnTab = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.SplitContainer2 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.pnlUserGroups = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.tlUserGroup = New LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList()
        Me.pnlFunctions = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.SplitContainer1 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.tlLANTAVIAFunctions = New LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList()
        Me.tlClientFunctions = New LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList()
        Me.pnlAddRemove.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.txtGroupName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtDescription.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkActive.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnButtons.SuspendLayout()
        Me.pnTab.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.pnlUserGroups.SuspendLayout()
        CType(Me.tlUserGroup, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlFunctions.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.tlLANTAVIAFunctions, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tlClientFunctions, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ImgTickUntick
        '
        Me.ImgTickUntick.ImageStream = CType(resources.GetObject("ImgTickUntick.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImgTickUntick.TransparentColor = System.Drawing.Color.Transparent
        Me.ImgTickUntick.Images.SetKeyName(0, "")
        Me.ImgTickUntick.Images.SetKeyName(1, "")
        Me.ImgTickUntick.Images.SetKeyName(2, "")
        '
        'ImgLstMember
        '
        Me.ImgLstMember.ImageStream = CType(resources.GetObject("ImgLstMember.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImgLstMember.TransparentColor = System.Drawing.Color.Transparent
        Me.ImgLstMember.Images.SetKeyName(0, "")
        Me.ImgLstMember.Images.SetKeyName(1, "")
        Me.ImgLstMember.Images.SetKeyName(2, "")
        '
        'pnlAddRemove
        '
        Me.pnlAddRemove.Controls.Add(Me.btnRemoveUserGroup)
        Me.pnlAddRemove.Controls.Add(Me.btnAddUserGroup)
        Me.pnlAddRemove.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlAddRemove.Location = New System.Drawing.Point(0, 390)
        Me.pnlAddRemove.Name = "pnlAddRemove"
        Me.pnlAddRemove.Size = New System.Drawing.Size(227, 37)
        Me.pnlAddRemove.TabIndex = 2
        '
        'btnRemoveUserGroup
        '
        Me.btnRemoveUserGroup.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRemoveUserGroup.Location = New System.Drawing.Point(86, 6)
        Me.btnRemoveUserGroup.Name = "btnRemoveUserGroup"
        Me.btnRemoveUserGroup.Size = New System.Drawing.Size(72, 26)
        Me.btnRemoveUserGroup.TabIndex = 1
        Me.btnRemoveUserGroup.Text = "&Remove"
        '
        'btnAddUserGroup
        '
        Me.btnAddUserGroup.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAddUserGroup.Location = New System.Drawing.Point(6, 6)
        Me.btnAddUserGroup.Name = "btnAddUserGroup"
        Me.btnAddUserGroup.Size = New System.Drawing.Size(72, 26)
        Me.btnAddUserGroup.TabIndex = 0
        Me.btnAddUserGroup.Text = "&Add..."
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.lblGroupName)
        Me.Panel1.Controls.Add(Me.btnBrowseFunctionGroup)
        Me.Panel1.Controls.Add(Me.txtGroupName)
        Me.Panel1.Controls.Add(Me.lblDescription)
        Me.Panel1.Controls.Add(Me.txtDescription)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(724, 65)
        Me.Panel1.TabIndex = 0
        '
        'lblGroupName
        '
        Me.lblGroupName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblGroupName.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblGroupName.Location = New System.Drawing.Point(7, 6)
        Me.lblGroupName.Name = "lblGroupName"
        Me.lblGroupName.Size = New System.Drawing.Size(96, 26)
        Me.lblGroupName.TabIndex = 0
        Me.lblGroupName.Text = "Group name"
        Me.lblGroupName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseFunctionGroup
        '
        Me.btnBrowseFunctionGroup.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBrowseFunctionGroup.Location = New System.Drawing.Point(311, 9)
        Me.btnBrowseFunctionGroup.Name = "btnBrowseFunctionGroup"
        Me.btnBrowseFunctionGroup.Size = New System.Drawing.Size(24, 21)
        Me.btnBrowseFunctionGroup.TabIndex = 2
        Me.btnBrowseFunctionGroup.Text = "..."
        Me.btnBrowseFunctionGroup.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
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
        Me.txtGroupName.EditValue = ""
        Me.txtGroupName.HideSelection = True
        Me.txtGroupName.ID = CType(0, Long)
        Me.txtGroupName.ImageBrowseButton = Nothing
        Me.txtGroupName.Location = New System.Drawing.Point(104, 9)
        Me.txtGroupName.MaxLength = 250
        Me.txtGroupName.MenuName = "mnuFunctionGroup_Listbox"
        Me.txtGroupName.MinLength = 0
        Me.txtGroupName.Mode = LANTAVIA_DX_Controls.DisplayMode.Lookup
        Me.txtGroupName.Name = "txtGroupName"
        Me.txtGroupName.NumericValue = CType(0, Double)
        Me.txtGroupName.ParamName = ""
        Me.txtGroupName.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtGroupName.Properties.MaxLength = 250
        Me.txtGroupName.Required = False
        Me.txtGroupName.SearchField1Value = ""
        Me.txtGroupName.SearchField2Value = ""
        Me.txtGroupName.ShortcutsEnabled = True
        Me.txtGroupName.ShowButtonTooltip = False
        Me.txtGroupName.Size = New System.Drawing.Size(202, 20)
        Me.txtGroupName.SuppressLookup = False
        Me.txtGroupName.TabIndex = 1
        Me.txtGroupName.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'lblDescription
        '
        Me.lblDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblDescription.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblDescription.Location = New System.Drawing.Point(7, 32)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(96, 26)
        Me.lblDescription.TabIndex = 3
        Me.lblDescription.Text = "Description"
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtDescription
        '
        Me.txtDescription.HideSelection = True
        Me.txtDescription.Location = New System.Drawing.Point(104, 34)
        Me.txtDescription.MaxLength = 250
        Me.txtDescription.MinLength = 0
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtDescription.Properties.MaxLength = 250
        Me.txtDescription.Required = False
        Me.txtDescription.ShortcutsEnabled = True
        Me.txtDescription.Size = New System.Drawing.Size(232, 20)
        Me.txtDescription.TabIndex = 4
        Me.txtDescription.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'chkActive
        '
        Me.chkActive.AutoCheck = True
        Me.chkActive.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkActive.EditValue = True
        Me.chkActive.Location = New System.Drawing.Point(12, 14)
        Me.chkActive.Name = "chkActive"
        Me.chkActive.Properties.Caption = "Active"
        Me.chkActive.Size = New System.Drawing.Size(215, 20)
        Me.chkActive.TabIndex = 3
        Me.chkActive.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnSave.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnSave.Location = New System.Drawing.Point(491, 9)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(72, 25)
        Me.btnSave.TabIndex = 0
        Me.btnSave.Text = "&Save"
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnExit.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnExit.Location = New System.Drawing.Point(644, 9)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 25)
        Me.btnExit.TabIndex = 2
        Me.btnExit.Text = "E&xit"
        '
        'pnButtons
        '
        Me.pnButtons.Controls.Add(Me.btnClear)
        Me.pnButtons.Controls.Add(Me.btnSave)
        Me.pnButtons.Controls.Add(Me.btnExit)
        Me.pnButtons.Controls.Add(Me.lblNodeInformation)
        Me.pnButtons.Controls.Add(Me.chkActive)
        Me.pnButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnButtons.Location = New System.Drawing.Point(0, 491)
        Me.pnButtons.Name = "pnButtons"
        Me.pnButtons.Size = New System.Drawing.Size(724, 43)
        Me.pnButtons.TabIndex = 1
        '
        'btnClear
        '
        Me.btnClear.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClear.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClear.Location = New System.Drawing.Point(567, 9)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(72, 25)
        Me.btnClear.TabIndex = 1
        Me.btnClear.Text = "&Clear"
        '
        'lblNodeInformation
        '
        Me.lblNodeInformation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblNodeInformation.ForeColor = System.Drawing.Color.Red
        Me.lblNodeInformation.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblNodeInformation.Location = New System.Drawing.Point(228, 16)
        Me.lblNodeInformation.Name = "lblNodeInformation"
        Me.lblNodeInformation.Size = New System.Drawing.Size(254, 20)
        Me.lblNodeInformation.TabIndex = 4
        Me.lblNodeInformation.Text = "Node information"
        '
        'pnTab
        '
        Me.pnTab.Controls.Add(Me.SplitContainer2)
        Me.pnTab.Controls.Add(Me.Panel1)
        Me.pnTab.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnTab.Location = New System.Drawing.Point(0, 0)
        Me.pnTab.Name = "pnTab"
        Me.pnTab.Size = New System.Drawing.Size(724, 491)
        Me.pnTab.TabIndex = 1
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 64)
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.pnlUserGroups)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.pnlFunctions)
        Me.SplitContainer2.Size = New System.Drawing.Size(722, 427)
        Me.SplitContainer2.SplitterPosition = 227
        Me.SplitContainer2.TabIndex = 5
        '
        'pnlUserGroups
        '
        Me.pnlUserGroups.Controls.Add(Me.tlUserGroup)
        Me.pnlUserGroups.Controls.Add(Me.pnlAddRemove)
        Me.pnlUserGroups.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlUserGroups.Location = New System.Drawing.Point(0, 0)
        Me.pnlUserGroups.Name = "pnlUserGroups"
        Me.pnlUserGroups.Size = New System.Drawing.Size(227, 427)
        Me.pnlUserGroups.TabIndex = 27
        '
        'tlUserGroup
        '
        Me.tlUserGroup.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tlUserGroup.Location = New System.Drawing.Point(1, 0)
        Me.tlUserGroup.Name = "tlUserGroup"
        Me.tlUserGroup.Size = New System.Drawing.Size(224, 387)
        Me.tlUserGroup.TabIndex = 1
        TreeListUISettings4.CustomForeColour = System.Drawing.Color.Empty
        TreeListUISettings4.EnableHotTrack = False
        TreeListUISettings4.FocusedBackColour = System.Drawing.Color.Empty
        TreeListUISettings4.FocusedForeColour = System.Drawing.Color.Empty
        TreeListUISettings4.Font = Nothing
        TreeListUISettings4.ForeColour = System.Drawing.Color.Empty
        TreeListUISettings4.HotTrackForeColour = System.Drawing.Color.Empty
        TreeListUISettings4.MenuWidth = CType(0, Long)
        TreeListUISettings4.NoPermissionsForeColour = System.Drawing.Color.Empty
        TreeListUISettings4.ProfileType = Nothing
        TreeListUISettings4.RowHeight = CType(0, Long)
        TreeListUISettings4.ShowIcons = False
        TreeListUISettings4.TreeLevelWidth = 0
        Me.tlUserGroup.UISettings = TreeListUISettings4
        '
        'pnlFunctions
        '
        Me.pnlFunctions.Controls.Add(Me.SplitContainer1)
        Me.pnlFunctions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlFunctions.Location = New System.Drawing.Point(0, 0)
        Me.pnlFunctions.Name = "pnlFunctions"
        Me.pnlFunctions.Size = New System.Drawing.Size(491, 427)
        Me.pnlFunctions.TabIndex = 30
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.tlLANTAVIAFunctions)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.tlClientFunctions)
        Me.SplitContainer1.Size = New System.Drawing.Size(491, 427)
        Me.SplitContainer1.SplitterPosition = 236
        Me.SplitContainer1.TabIndex = 33
        '
        'tlLANTAVIAFunctions
        '
        Me.tlLANTAVIAFunctions.AllowDrop = True
        Me.tlLANTAVIAFunctions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tlLANTAVIAFunctions.Location = New System.Drawing.Point(0, 0)
        Me.tlLANTAVIAFunctions.Name = "tlLANTAVIAFunctions"
        Me.tlLANTAVIAFunctions.Size = New System.Drawing.Size(235, 430)
        Me.tlLANTAVIAFunctions.TabIndex = 1
        TreeListUISettings1.CustomForeColour = System.Drawing.Color.Empty
        TreeListUISettings1.EnableHotTrack = False
        TreeListUISettings1.FocusedBackColour = System.Drawing.Color.Empty
        TreeListUISettings1.FocusedForeColour = System.Drawing.Color.Empty
        TreeListUISettings1.Font = Nothing
        TreeListUISettings1.ForeColour = System.Drawing.Color.Empty
        TreeListUISettings1.HotTrackForeColour = System.Drawing.Color.Empty
        TreeListUISettings1.MenuWidth = CType(0, Long)
        TreeListUISettings1.NoPermissionsForeColour = System.Drawing.Color.Empty
        TreeListUISettings1.ProfileType = Nothing
        TreeListUISettings1.RowHeight = CType(0, Long)
        TreeListUISettings1.ShowIcons = False
        TreeListUISettings1.TreeLevelWidth = 0
        Me.tlLANTAVIAFunctions.UISettings = TreeListUISettings1
        '
        'tlClientFunctions
        '
        Me.tlClientFunctions.AllowDrop = True
        Me.tlClientFunctions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tlClientFunctions.Location = New System.Drawing.Point(1, 0)
        Me.tlClientFunctions.Name = "tlClientFunctions"
        Me.tlClientFunctions.Size = New System.Drawing.Size(250, 430)
        Me.tlClientFunctions.TabIndex = 2
        TreeListUISettings2.CustomForeColour = System.Drawing.Color.Empty
        TreeListUISettings2.EnableHotTrack = False
        TreeListUISettings2.FocusedBackColour = System.Drawing.Color.Empty
        TreeListUISettings2.FocusedForeColour = System.Drawing.Color.Empty
        TreeListUISettings2.Font = Nothing
        TreeListUISettings2.ForeColour = System.Drawing.Color.Empty
        TreeListUISettings2.HotTrackForeColour = System.Drawing.Color.Empty
        TreeListUISettings2.MenuWidth = CType(0, Long)
        TreeListUISettings2.NoPermissionsForeColour = System.Drawing.Color.Empty
        TreeListUISettings2.ProfileType = Nothing
        TreeListUISettings2.RowHeight = CType(0, Long)
        TreeListUISettings2.ShowIcons = False
        TreeListUISettings2.TreeLevelWidth = 0
        Me.tlClientFunctions.UISettings = TreeListUISettings2
        Me.tlClientFunctions.Visible = False
        '
        'frmFunctionGroup
        '
        Me.Appearance.Options.UseFont = True
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(724, 534)
        Me.Controls.Add(Me.pnTab)
        Me.Controls.Add(Me.pnButtons)
        Me.Name = "frmFunctionGroup"
        Me.Text = "Function Group"
        Me.Theme = LANTAVIA_DX_Controls.enumTheme.Office2010Blue
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnlAddRemove.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        CType(Me.txtGroupName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtDescription.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkActive.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnButtons.ResumeLayout(False)
        Me.pnTab.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        Me.pnlUserGroups.ResumeLayout(False)
        CType(Me.tlUserGroup, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlFunctions.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.tlLANTAVIAFunctions, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tlClientFunctions, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub


End Class
