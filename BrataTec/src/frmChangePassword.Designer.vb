<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChangePassword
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
    Friend WithEvents txtOldPassword As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents Panel1 As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents btnSave As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblOldPassword As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblNewPassword As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtNewPassword As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents txtConfirmPassword As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents lblConfirmPassword As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblUser As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtUserName As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        lblOldPassword = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        txtOldPassword = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        lblNewPassword = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        txtNewPassword = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        txtConfirmPassword = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        lblConfirmPassword = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Panel1 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        btnSave = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        lblUser = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        txtUserName = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        CType(txtOldPassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(txtNewPassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(txtConfirmPassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Panel1, System.ComponentModel.ISupportInitialize).BeginInit()
        Panel1.SuspendLayout()
        CType(txtUserName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' lblOldPassword
        ' 
        lblOldPassword.Appearance.Options.UseTextOptions = True
        lblOldPassword.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        lblOldPassword.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        lblOldPassword.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        lblOldPassword.Image = Nothing
        lblOldPassword.ImageAlign = ContentAlignment.MiddleLeft
        lblOldPassword.Location = New Point(17, 38)
        lblOldPassword.Name = "lblOldPassword"
        lblOldPassword.Size = New Size(105, 21)
        lblOldPassword.TabIndex = 2
        lblOldPassword.Text = "Old Password"
        lblOldPassword.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' txtOldPassword
        ' 
        txtOldPassword.EditValue = ""
        txtOldPassword.HideSelection = True
        txtOldPassword.Location = New Point(131, 38)
        txtOldPassword.MaxLength = 0
        txtOldPassword.MinLength = 0
        txtOldPassword.Name = "txtOldPassword"
        txtOldPassword.PasswordChar = "*"c
        txtOldPassword.Properties.PasswordChar = "*"c
        txtOldPassword.Required = False
        txtOldPassword.ShortcutsEnabled = True
        txtOldPassword.Size = New Size(141, 20)
        txtOldPassword.TabIndex = 3
        txtOldPassword.TextAlign = HorizontalAlignment.Left
        ' 
        ' lblNewPassword
        ' 
        lblNewPassword.Appearance.Options.UseTextOptions = True
        lblNewPassword.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        lblNewPassword.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        lblNewPassword.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        lblNewPassword.Image = Nothing
        lblNewPassword.ImageAlign = ContentAlignment.MiddleLeft
        lblNewPassword.Location = New Point(17, 67)
        lblNewPassword.Name = "lblNewPassword"
        lblNewPassword.Size = New Size(105, 21)
        lblNewPassword.TabIndex = 4
        lblNewPassword.Text = "New Password"
        lblNewPassword.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' txtNewPassword
        ' 
        txtNewPassword.EditValue = ""
        txtNewPassword.HideSelection = True
        txtNewPassword.Location = New Point(131, 67)
        txtNewPassword.MaxLength = 0
        txtNewPassword.MinLength = 0
        txtNewPassword.Name = "txtNewPassword"
        txtNewPassword.PasswordChar = "*"c
        txtNewPassword.Properties.PasswordChar = "*"c
        txtNewPassword.Required = False
        txtNewPassword.ShortcutsEnabled = True
        txtNewPassword.Size = New Size(141, 20)
        txtNewPassword.TabIndex = 5
        txtNewPassword.TextAlign = HorizontalAlignment.Left
        ' 
        ' txtConfirmPassword
        ' 
        txtConfirmPassword.EditValue = ""
        txtConfirmPassword.HideSelection = True
        txtConfirmPassword.Location = New Point(131, 96)
        txtConfirmPassword.MaxLength = 0
        txtConfirmPassword.MinLength = 0
        txtConfirmPassword.Name = "txtConfirmPassword"
        txtConfirmPassword.PasswordChar = "*"c
        txtConfirmPassword.Properties.PasswordChar = "*"c
        txtConfirmPassword.Required = False
        txtConfirmPassword.ShortcutsEnabled = True
        txtConfirmPassword.Size = New Size(141, 20)
        txtConfirmPassword.TabIndex = 7
        txtConfirmPassword.TextAlign = HorizontalAlignment.Left
        ' 
        ' lblConfirmPassword
        ' 
        lblConfirmPassword.Appearance.Options.UseTextOptions = True
        lblConfirmPassword.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        lblConfirmPassword.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        lblConfirmPassword.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        lblConfirmPassword.Image = Nothing
        lblConfirmPassword.ImageAlign = ContentAlignment.MiddleLeft
        lblConfirmPassword.Location = New Point(17, 96)
        lblConfirmPassword.Name = "lblConfirmPassword"
        lblConfirmPassword.Size = New Size(105, 21)
        lblConfirmPassword.TabIndex = 6
        lblConfirmPassword.Text = "Confirm Password"
        lblConfirmPassword.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' Panel1
        ' 
        Panel1.Controls.Add(btnSave)
        Panel1.Controls.Add(btnExit)
        Panel1.Dock = DockStyle.Bottom
        Panel1.Location = New Point(0, 123)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(294, 43)
        Panel1.TabIndex = 8
        ' 
        ' btnSave
        ' 
        btnSave.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnSave.Appearance.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        btnSave.Appearance.Options.UseFont = True
        btnSave.ImageAlign = ContentAlignment.MiddleLeft
        btnSave.Location = New Point(134, 9)
        btnSave.Name = "btnSave"
        btnSave.Size = New Size(72, 25)
        btnSave.TabIndex = 0
        btnSave.Text = "&Save"
        btnSave.TextAlign = ContentAlignment.MiddleCenter
        btnSave.TextImageRelation = TextImageRelation.ImageBeforeText
        ' 
        ' btnExit
        ' 
        btnExit.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnExit.Appearance.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        btnExit.Appearance.Options.UseFont = True
        btnExit.DialogResult = DialogResult.Cancel
        btnExit.ImageAlign = ContentAlignment.MiddleLeft
        btnExit.Location = New Point(214, 9)
        btnExit.Name = "btnExit"
        btnExit.Size = New Size(72, 25)
        btnExit.TabIndex = 1
        btnExit.Text = "E&xit"
        btnExit.TextAlign = ContentAlignment.MiddleCenter
        btnExit.TextImageRelation = TextImageRelation.ImageBeforeText
        ' 
        ' lblUser
        ' 
        lblUser.Appearance.Options.UseTextOptions = True
        lblUser.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        lblUser.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        lblUser.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        lblUser.Image = Nothing
        lblUser.ImageAlign = ContentAlignment.MiddleLeft
        lblUser.Location = New Point(17, 10)
        lblUser.Name = "lblUser"
        lblUser.Size = New Size(105, 21)
        lblUser.TabIndex = 0
        lblUser.Text = "User"
        lblUser.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' txtUserName
        ' 
        txtUserName.EditValue = ""
        txtUserName.HideSelection = True
        txtUserName.Location = New Point(131, 10)
        txtUserName.MaxLength = 0
        txtUserName.MinLength = 0
        txtUserName.Name = "txtUserName"
        txtUserName.PasswordChar = Nothing
        txtUserName.Properties.Appearance.BackColor = Color.LightYellow
        txtUserName.Properties.Appearance.Options.UseBackColor = True
        txtUserName.Properties.ReadOnly = True
        txtUserName.Required = False
        txtUserName.ShortcutsEnabled = True
        txtUserName.Size = New Size(141, 20)
        txtUserName.TabIndex = 1
        txtUserName.TextAlign = HorizontalAlignment.Left
        ' 
        ' frmChangePassword
        ' 
        Appearance.Options.UseFont = True
        AutoScaleBaseSize = New Size(5, 14)
        CancelButton = btnExit
        ClientSize = New Size(294, 166)
        Controls.Add(Panel1)
        Controls.Add(txtOldPassword)
        Controls.Add(lblOldPassword)
        Controls.Add(lblNewPassword)
        Controls.Add(txtNewPassword)
        Controls.Add(txtConfirmPassword)
        Controls.Add(lblConfirmPassword)
        Controls.Add(lblUser)
        Controls.Add(txtUserName)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmChangePassword"
        StartPosition = FormStartPosition.CenterParent
        Text = "Change Password"
        Theme = LANTAVIA_DX_Controls.enumTheme.XP_Light
        CType(txtOldPassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(txtNewPassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(txtConfirmPassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Panel1, System.ComponentModel.ISupportInitialize).EndInit()
        Panel1.ResumeLayout(False)
        CType(txtUserName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub
End Class
