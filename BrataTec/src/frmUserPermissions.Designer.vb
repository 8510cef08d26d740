<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUserPermissions
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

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
        Dim Cls_MachineProfile_UISettings1 As LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings = New LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUserPermissions))
        Me.tlFunctions = New LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList()
        Me.ImgTickUntick = New System.Windows.Forms.ImageList(Me.components)
        Me.lblUserName = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnBrowseUserName = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.txtUserName = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.pnButtons = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.btnClear = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblNodeInformation = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.ImgLstMember = New System.Windows.Forms.ImageList(Me.components)
        CType(Me.tlFunctions, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlFunctions
        '
        Me.tlFunctions.AllowDrop = True
        Me.tlFunctions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tlFunctions.Location = New System.Drawing.Point(12, 52)
        Me.tlFunctions.Name = "tlFunctions"
        Me.tlFunctions.Size = New System.Drawing.Size(641, 414)
        Me.tlFunctions.TabIndex = 4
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
        Me.tlFunctions.UISettings = Cls_MachineProfile_UISettings1
        '
        'ImgTickUntick
        '
        Me.ImgTickUntick.ImageStream = CType(resources.GetObject("ImgTickUntick.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImgTickUntick.TransparentColor = System.Drawing.Color.Transparent
        Me.ImgTickUntick.Images.SetKeyName(0, "")
        Me.ImgTickUntick.Images.SetKeyName(1, "")
        Me.ImgTickUntick.Images.SetKeyName(2, "")
        '
        'lblUserName
        '
        Me.lblUserName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblUserName.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblUserName.Location = New System.Drawing.Point(14, 12)
        Me.lblUserName.Name = "lblUserName"
        Me.lblUserName.Size = New System.Drawing.Size(64, 20)
        Me.lblUserName.TabIndex = 0
        Me.lblUserName.Text = "User"
        Me.lblUserName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseUserName
        '
        Me.btnBrowseUserName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBrowseUserName.Location = New System.Drawing.Point(291, 12)
        Me.btnBrowseUserName.Name = "btnBrowseUserName"
        Me.btnBrowseUserName.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseUserName.TabIndex = 2
        Me.btnBrowseUserName.Text = "..."
        Me.btnBrowseUserName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtUserName
        '
        Me.txtUserName.AlwaysExactMatch = False
        Me.txtUserName.BrowseButton = Me.btnBrowseUserName
        Me.txtUserName.BrowseButtonExist = True
        Me.txtUserName.Code = ""
        Me.txtUserName.Description = ""
        Me.txtUserName.DetailsObject = Nothing
        Me.txtUserName.DisableMoveToNextField = False
        Me.txtUserName.DoNotBrowseEmpty = False
        Me.txtUserName.ID = CType(0, Long)
        Me.txtUserName.ImageBrowseButton = Nothing
        Me.txtUserName.Location = New System.Drawing.Point(84, 12)
        Me.txtUserName.MaxLength = 250
        Me.txtUserName.MenuName = "mnuuserlistbox"
        Me.txtUserName.MinLength = 0
        Me.txtUserName.Mode = LANTAVIA_DX_Controls.DisplayMode.Browse
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.NumericValue = 0.0R
        Me.txtUserName.ParamName = ""
        Me.txtUserName.Required = False
        Me.txtUserName.SearchField1Value = ""
        Me.txtUserName.SearchField2Value = ""
        Me.txtUserName.ShowButtonTooltip = False
        Me.txtUserName.Size = New System.Drawing.Size(202, 20)
        Me.txtUserName.SuppressLookup = False
        Me.txtUserName.TabIndex = 1
        '
        'pnButtons
        '
        Me.pnButtons.Controls.Add(Me.btnClear)
        Me.pnButtons.Controls.Add(Me.btnExit)
        Me.pnButtons.Controls.Add(Me.lblNodeInformation)
        Me.pnButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnButtons.Location = New System.Drawing.Point(0, 472)
        Me.pnButtons.Name = "pnButtons"
        Me.pnButtons.Size = New System.Drawing.Size(665, 40)
        Me.pnButtons.TabIndex = 5
        '
        'btnClear
        '
        Me.btnClear.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClear.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClear.Location = New System.Drawing.Point(508, 8)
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
        Me.btnExit.Location = New System.Drawing.Point(585, 8)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 2
        Me.btnExit.Text = "E&xit"
        '
        'lblNodeInformation
        '
        Me.lblNodeInformation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblNodeInformation.ForeColor = System.Drawing.Color.Red
        Me.lblNodeInformation.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblNodeInformation.Location = New System.Drawing.Point(228, 15)
        Me.lblNodeInformation.Name = "lblNodeInformation"
        Me.lblNodeInformation.Size = New System.Drawing.Size(195, 18)
        Me.lblNodeInformation.TabIndex = 0
        Me.lblNodeInformation.Text = "Node information"
        '
        'ImgLstMember
        '
        Me.ImgLstMember.ImageStream = CType(resources.GetObject("ImgLstMember.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImgLstMember.TransparentColor = System.Drawing.Color.Transparent
        Me.ImgLstMember.Images.SetKeyName(0, "")
        Me.ImgLstMember.Images.SetKeyName(1, "")
        Me.ImgLstMember.Images.SetKeyName(2, "")
        '
        'frmUserPermissions
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(665, 512)
        Me.Controls.Add(Me.pnButtons)
        Me.Controls.Add(Me.lblUserName)
        Me.Controls.Add(Me.btnBrowseUserName)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.tlFunctions)
        Me.Name = "frmUserPermissions"
        Me.Text = "User Permissions"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.tlFunctions, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnButtons.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents tlFunctions As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList
    Friend WithEvents lblUserName As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnBrowseUserName As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtUserName As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents pnButtons As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents btnClear As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblNodeInformation As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents ImgTickUntick As ImageList
    Friend WithEvents ImgLstMember As ImageList
End Class
