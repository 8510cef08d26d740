<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChangeAuthorisation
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
        Me.txtOldPassword = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.lblOldPassword = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblNewPassword = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtNewPassword = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.lblUser = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtUserName = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.Panel1 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.btnSave = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtOldPassword
        '
        Me.txtOldPassword.Location = New System.Drawing.Point(129, 32)
        Me.txtOldPassword.Name = "txtOldPassword"
        Me.txtOldPassword.Size = New System.Drawing.Size(141, 20)
        Me.txtOldPassword.TabIndex = 3
        '
        'lblOldPassword
        '
        Me.lblOldPassword.Location = New System.Drawing.Point(5, 32)
        Me.lblOldPassword.Name = "lblOldPassword"
        Me.lblOldPassword.Size = New System.Drawing.Size(118, 20)
        Me.lblOldPassword.TabIndex = 2
        Me.lblOldPassword.Text = "Old Authorisation"
        Me.lblOldPassword.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblNewPassword
        '
        Me.lblNewPassword.Location = New System.Drawing.Point(5, 58)
        Me.lblNewPassword.Name = "lblNewPassword"
        Me.lblNewPassword.Size = New System.Drawing.Size(118, 20)
        Me.lblNewPassword.TabIndex = 4
        Me.lblNewPassword.Text = "New Authorisation"
        Me.lblNewPassword.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtNewPassword
        '
        Me.txtNewPassword.Location = New System.Drawing.Point(129, 58)
        Me.txtNewPassword.Name = "txtNewPassword"
        Me.txtNewPassword.Size = New System.Drawing.Size(141, 20)
        Me.txtNewPassword.TabIndex = 5
        '
        'lblUser
        '
        Me.lblUser.Location = New System.Drawing.Point(5, 6)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(118, 20)
        Me.lblUser.TabIndex = 0
        Me.lblUser.Text = "User"
        Me.lblUser.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtUserName
        '
        Me.txtUserName.BackColor = System.Drawing.Color.LightYellow
        Me.txtUserName.Location = New System.Drawing.Point(129, 6)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.ReadOnly = True
        Me.txtUserName.Size = New System.Drawing.Size(141, 20)
        Me.txtUserName.TabIndex = 1
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnSave)
        Me.Panel1.Controls.Add(Me.btnExit)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 96)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(297, 40)
        Me.Panel1.TabIndex = 6
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Location = New System.Drawing.Point(137, 8)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(72, 24)
        Me.btnSave.TabIndex = 0
        Me.btnSave.Text = "&Save"
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Location = New System.Drawing.Point(217, 8)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 1
        Me.btnExit.Text = "E&xit"
        '
        'frmChangeAuthorisation
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnExit
        Me.ClientSize = New System.Drawing.Size(297, 136)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.txtOldPassword)
        Me.Controls.Add(Me.lblOldPassword)
        Me.Controls.Add(Me.lblNewPassword)
        Me.Controls.Add(Me.txtNewPassword)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.txtUserName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmChangeAuthorisation"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Change Authorisation Code"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtOldPassword As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents lblOldPassword As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblNewPassword As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtNewPassword As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents lblUser As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtUserName As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents Panel1 As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents btnSave As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button

End Class
