<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmServerConfig_MSAccess
    Inherits System.Windows.Forms.Form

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

    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents txtServerIP As TextBox
    Friend WithEvents txtServerPort As TextBox
    Friend WithEvents txtDatabaseName As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents cmbDefaultLanguage As ComboBox
    Friend WithEvents btnSave As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents gbServerInfo As GroupBox
    Friend WithEvents gbDBServerInfo As GroupBox
    Friend WithEvents gbLanguageInfo As GroupBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmServerConfig_MSAccess))
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.gbServerInfo = New System.Windows.Forms.GroupBox()
        Me.txtServerPort = New System.Windows.Forms.TextBox()
        Me.txtServerIP = New System.Windows.Forms.TextBox()
        Me.gbDBServerInfo = New System.Windows.Forms.GroupBox()
        Me.txtDatabaseName = New System.Windows.Forms.TextBox()
        Me.gbLanguageInfo = New System.Windows.Forms.GroupBox()
        Me.cmbDefaultLanguage = New System.Windows.Forms.ComboBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.gbServerInfo.SuspendLayout
        Me.gbDBServerInfo.SuspendLayout
        Me.gbLanguageInfo.SuspendLayout
        Me.SuspendLayout
        '
        'btnSave
        '
        Me.btnSave.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.btnSave.Location = New System.Drawing.Point(176, 216)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.TabIndex = 3
        Me.btnSave.Text = "&Save"
        '
        'btnCancel
        '
        Me.btnCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.btnCancel.Location = New System.Drawing.Point(264, 216)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "&Cancel"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Navy
        Me.Label1.Location = New System.Drawing.Point(40, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(88, 23)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "IP Address :"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Navy
        Me.Label2.Location = New System.Drawing.Point(40, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(88, 23)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Port Number :"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label5.ForeColor = System.Drawing.Color.Navy
        Me.Label5.Location = New System.Drawing.Point(8, 24)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(120, 23)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Database Location :"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'gbServerInfo
        '
        Me.gbServerInfo.Controls.Add(Me.txtServerPort)
        Me.gbServerInfo.Controls.Add(Me.txtServerIP)
        Me.gbServerInfo.Controls.Add(Me.Label2)
        Me.gbServerInfo.Controls.Add(Me.Label1)
        Me.gbServerInfo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.gbServerInfo.ForeColor = System.Drawing.Color.Black
        Me.gbServerInfo.Location = New System.Drawing.Point(8, 8)
        Me.gbServerInfo.Name = "gbServerInfo"
        Me.gbServerInfo.Size = New System.Drawing.Size(328, 80)
        Me.gbServerInfo.TabIndex = 0
        Me.gbServerInfo.TabStop = false
        Me.gbServerInfo.Text = "Server Information :"
        '
        'txtServerPort
        '
        Me.txtServerPort.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtServerPort.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtServerPort.Location = New System.Drawing.Point(136, 48)
        Me.txtServerPort.Name = "txtServerPort"
        Me.txtServerPort.Size = New System.Drawing.Size(176, 21)
        Me.txtServerPort.TabIndex = 3
        Me.txtServerPort.Text = ""
        '
        'txtServerIP
        '
        Me.txtServerIP.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtServerIP.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtServerIP.Location = New System.Drawing.Point(136, 24)
        Me.txtServerIP.Name = "txtServerIP"
        Me.txtServerIP.Size = New System.Drawing.Size(176, 21)
        Me.txtServerIP.TabIndex = 1
        Me.txtServerIP.Text = ""
        '
        'gbDBServerInfo
        '
        Me.gbDBServerInfo.Controls.Add(Me.txtDatabaseName)
        Me.gbDBServerInfo.Controls.Add(Me.Label5)
        Me.gbDBServerInfo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.gbDBServerInfo.ForeColor = System.Drawing.Color.Black
        Me.gbDBServerInfo.Location = New System.Drawing.Point(8, 96)
        Me.gbDBServerInfo.Name = "gbDBServerInfo"
        Me.gbDBServerInfo.Size = New System.Drawing.Size(328, 56)
        Me.gbDBServerInfo.TabIndex = 1
        Me.gbDBServerInfo.TabStop = false
        Me.gbDBServerInfo.Text = "Database Information :"
        '
        'txtDatabaseName
        '
        Me.txtDatabaseName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDatabaseName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtDatabaseName.Location = New System.Drawing.Point(136, 24)
        Me.txtDatabaseName.Name = "txtDatabaseName"
        Me.txtDatabaseName.Size = New System.Drawing.Size(176, 21)
        Me.txtDatabaseName.TabIndex = 9
        Me.txtDatabaseName.Text = ""
        '
        'gbLanguageInfo
        '
        Me.gbLanguageInfo.Controls.Add(Me.cmbDefaultLanguage)
        Me.gbLanguageInfo.Controls.Add(Me.Label10)
        Me.gbLanguageInfo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.gbLanguageInfo.ForeColor = System.Drawing.Color.Black
        Me.gbLanguageInfo.Location = New System.Drawing.Point(8, 160)
        Me.gbLanguageInfo.Name = "gbLanguageInfo"
        Me.gbLanguageInfo.Size = New System.Drawing.Size(328, 48)
        Me.gbLanguageInfo.TabIndex = 2
        Me.gbLanguageInfo.TabStop = false
        Me.gbLanguageInfo.Text = "Language Infromation : "
        '
        'cmbDefaultLanguage
        '
        Me.cmbDefaultLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDefaultLanguage.Location = New System.Drawing.Point(144, 17)
        Me.cmbDefaultLanguage.Name = "cmbDefaultLanguage"
        Me.cmbDefaultLanguage.Size = New System.Drawing.Size(176, 21)
        Me.cmbDefaultLanguage.Sorted = true
        Me.cmbDefaultLanguage.TabIndex = 1
        '
        'Label10
        '
        Me.Label10.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label10.ForeColor = System.Drawing.Color.Navy
        Me.Label10.Location = New System.Drawing.Point(16, 20)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(112, 23)
        Me.Label10.TabIndex = 0
        Me.Label10.Text = "Default Language : "
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'frmServerConfig_MSAccess
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(344, 247)
        Me.Controls.Add(Me.gbLanguageInfo)
        Me.Controls.Add(Me.gbDBServerInfo)
        Me.Controls.Add(Me.gbServerInfo)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
        Me.MaximizeBox = false
        Me.MinimizeBox = false
        Me.Name = "frmServerConfig_MSAccess"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Server Configuration"
        Me.gbServerInfo.ResumeLayout(false)
        Me.gbDBServerInfo.ResumeLayout(false)
        Me.gbLanguageInfo.ResumeLayout(false)
        Me.ResumeLayout(false)

End Sub
End Class
