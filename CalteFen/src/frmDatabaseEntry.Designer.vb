<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDatabaseEntry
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
        Me.gbDBServerInfo = New System.Windows.Forms.GroupBox
        Me.txtServerIPAddress = New System.Windows.Forms.TextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.txtUserName = New System.Windows.Forms.TextBox
        Me.txtDatabaseName = New System.Windows.Forms.TextBox
        Me.txtPortNo = New System.Windows.Forms.TextBox
        Me.txtClientIPAddress = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnSave = New System.Windows.Forms.Button
        Me.txtDatabaseCode = New System.Windows.Forms.TextBox
        Me.lblDatabaseCode = New System.Windows.Forms.Label
        Me.gbDBServerInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbDBServerInfo
        '
        Me.gbDBServerInfo.Controls.Add(Me.txtDatabaseCode)
        Me.gbDBServerInfo.Controls.Add(Me.lblDatabaseCode)
        Me.gbDBServerInfo.Controls.Add(Me.txtServerIPAddress)
        Me.gbDBServerInfo.Controls.Add(Me.Label8)
        Me.gbDBServerInfo.Controls.Add(Me.txtPassword)
        Me.gbDBServerInfo.Controls.Add(Me.txtUserName)
        Me.gbDBServerInfo.Controls.Add(Me.txtDatabaseName)
        Me.gbDBServerInfo.Controls.Add(Me.txtPortNo)
        Me.gbDBServerInfo.Controls.Add(Me.txtClientIPAddress)
        Me.gbDBServerInfo.Controls.Add(Me.Label4)
        Me.gbDBServerInfo.Controls.Add(Me.Label5)
        Me.gbDBServerInfo.Controls.Add(Me.Label3)
        Me.gbDBServerInfo.Controls.Add(Me.Label6)
        Me.gbDBServerInfo.Controls.Add(Me.Label7)
        Me.gbDBServerInfo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbDBServerInfo.ForeColor = System.Drawing.Color.Black
        Me.gbDBServerInfo.Location = New System.Drawing.Point(12, 7)
        Me.gbDBServerInfo.Name = "gbDBServerInfo"
        Me.gbDBServerInfo.Size = New System.Drawing.Size(400, 196)
        Me.gbDBServerInfo.TabIndex = 0
        Me.gbDBServerInfo.TabStop = False
        Me.gbDBServerInfo.Text = "SQL Server Information :"
        '
        'txtServerIPAddress
        '
        Me.txtServerIPAddress.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtServerIPAddress.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtServerIPAddress.Location = New System.Drawing.Point(154, 45)
        Me.txtServerIPAddress.Name = "txtServerIPAddress"
        Me.txtServerIPAddress.Size = New System.Drawing.Size(240, 21)
        Me.txtServerIPAddress.TabIndex = 3
        '
        'Label8
        '
        Me.Label8.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.Navy
        Me.Label8.Location = New System.Drawing.Point(10, 45)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(136, 21)
        Me.Label8.TabIndex = 2
        Me.Label8.Text = "IP Address for Server :"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtPassword
        '
        Me.txtPassword.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtPassword.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPassword.Location = New System.Drawing.Point(154, 141)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(240, 21)
        Me.txtPassword.TabIndex = 11
        '
        'txtUserName
        '
        Me.txtUserName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtUserName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtUserName.Location = New System.Drawing.Point(154, 117)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(240, 21)
        Me.txtUserName.TabIndex = 9
        '
        'txtDatabaseName
        '
        Me.txtDatabaseName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDatabaseName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDatabaseName.Location = New System.Drawing.Point(154, 165)
        Me.txtDatabaseName.Name = "txtDatabaseName"
        Me.txtDatabaseName.Size = New System.Drawing.Size(240, 21)
        Me.txtDatabaseName.TabIndex = 13
        '
        'txtPortNo
        '
        Me.txtPortNo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtPortNo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPortNo.Location = New System.Drawing.Point(154, 93)
        Me.txtPortNo.Name = "txtPortNo"
        Me.txtPortNo.Size = New System.Drawing.Size(240, 21)
        Me.txtPortNo.TabIndex = 7
        '
        'txtClientIPAddress
        '
        Me.txtClientIPAddress.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtClientIPAddress.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtClientIPAddress.Location = New System.Drawing.Point(154, 69)
        Me.txtClientIPAddress.Name = "txtClientIPAddress"
        Me.txtClientIPAddress.Size = New System.Drawing.Size(240, 21)
        Me.txtClientIPAddress.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.Navy
        Me.Label4.Location = New System.Drawing.Point(26, 93)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(120, 21)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Port Number :"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.Navy
        Me.Label5.Location = New System.Drawing.Point(26, 165)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(120, 21)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = "Database Name :"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Navy
        Me.Label3.Location = New System.Drawing.Point(10, 69)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(136, 21)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "IP Address for Client :"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.Color.Navy
        Me.Label6.Location = New System.Drawing.Point(26, 117)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(120, 21)
        Me.Label6.TabIndex = 8
        Me.Label6.Text = "Username :"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label7
        '
        Me.Label7.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.Navy
        Me.Label7.Location = New System.Drawing.Point(26, 141)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(120, 21)
        Me.Label7.TabIndex = 10
        Me.Label7.Text = "Password :"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Location = New System.Drawing.Point(333, 209)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "&Cancel"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Location = New System.Drawing.Point(253, 209)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.TabIndex = 1
        Me.btnSave.Text = "&Save"
        '
        'txtDatabaseCode
        '
        Me.txtDatabaseCode.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDatabaseCode.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDatabaseCode.Location = New System.Drawing.Point(154, 21)
        Me.txtDatabaseCode.Name = "txtDatabaseCode"
        Me.txtDatabaseCode.Size = New System.Drawing.Size(240, 21)
        Me.txtDatabaseCode.TabIndex = 1
        '
        'lblDatabaseCode
        '
        Me.lblDatabaseCode.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDatabaseCode.ForeColor = System.Drawing.Color.Navy
        Me.lblDatabaseCode.Location = New System.Drawing.Point(10, 21)
        Me.lblDatabaseCode.Name = "lblDatabaseCode"
        Me.lblDatabaseCode.Size = New System.Drawing.Size(136, 21)
        Me.lblDatabaseCode.TabIndex = 0
        Me.lblDatabaseCode.Text = "Database Code :"
        Me.lblDatabaseCode.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'frmDatabaseEntry
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(421, 239)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.gbDBServerInfo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDatabaseEntry"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Maintain Database Entry"
        Me.gbDBServerInfo.ResumeLayout(False)
        Me.gbDBServerInfo.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents gbDBServerInfo As System.Windows.Forms.GroupBox
    Friend WithEvents txtServerIPAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents txtDatabaseName As System.Windows.Forms.TextBox
    Friend WithEvents txtPortNo As System.Windows.Forms.TextBox
    Friend WithEvents txtClientIPAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents txtDatabaseCode As System.Windows.Forms.TextBox
    Friend WithEvents lblDatabaseCode As System.Windows.Forms.Label
End Class
