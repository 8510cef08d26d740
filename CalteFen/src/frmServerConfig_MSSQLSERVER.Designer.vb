<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmServerConfig_MSSQLSERVER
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

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtServerIP As System.Windows.Forms.TextBox
    Friend WithEvents txtServerPort As System.Windows.Forms.TextBox
    Friend WithEvents txtDBServerPort As System.Windows.Forms.TextBox
    Friend WithEvents txtDBServerUsername As System.Windows.Forms.TextBox
    Friend WithEvents txtDatabaseName As System.Windows.Forms.TextBox
    Friend WithEvents txtDBServerPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents cmbDefaultLanguage As System.Windows.Forms.ComboBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents gbServerInfo As System.Windows.Forms.GroupBox
    Friend WithEvents gbDBServerInfo As System.Windows.Forms.GroupBox
    Friend WithEvents gbLanguageInfo As System.Windows.Forms.GroupBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtDBServerIP_Client As System.Windows.Forms.TextBox
    Friend WithEvents txtDBServerIP_Server As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents gbLicense As System.Windows.Forms.GroupBox
    Friend WithEvents txtLicenseKey As System.Windows.Forms.TextBox
    Friend WithEvents txtActivationKey As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents txtServerName As System.Windows.Forms.TextBox
    Friend WithEvents txtUserControlPortNo As TextBox
    Friend WithEvents lblUserControlPortNo As Label

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmServerConfig_MSSQLSERVER))
        Me.btnSave = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.gbServerInfo = New System.Windows.Forms.GroupBox
        Me.txtUserControlPortNo = New System.Windows.Forms.TextBox
        Me.lblUserControlPortNo = New System.Windows.Forms.Label
        Me.txtServerName = New System.Windows.Forms.TextBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.txtServerPort = New System.Windows.Forms.TextBox
        Me.txtServerIP = New System.Windows.Forms.TextBox
        Me.gbDBServerInfo = New System.Windows.Forms.GroupBox
        Me.txtDBServerIP_Server = New System.Windows.Forms.TextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.txtDBServerPassword = New System.Windows.Forms.TextBox
        Me.txtDBServerUsername = New System.Windows.Forms.TextBox
        Me.txtDatabaseName = New System.Windows.Forms.TextBox
        Me.txtDBServerPort = New System.Windows.Forms.TextBox
        Me.txtDBServerIP_Client = New System.Windows.Forms.TextBox
        Me.gbLanguageInfo = New System.Windows.Forms.GroupBox
        Me.cmbDefaultLanguage = New System.Windows.Forms.ComboBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.gbLicense = New System.Windows.Forms.GroupBox
        Me.txtLicenseKey = New System.Windows.Forms.TextBox
        Me.txtActivationKey = New System.Windows.Forms.TextBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.gbServerInfo.SuspendLayout()
        Me.gbDBServerInfo.SuspendLayout()
        Me.gbLanguageInfo.SuspendLayout()
        Me.gbLicense.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Location = New System.Drawing.Point(248, 480)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.TabIndex = 4
        Me.btnSave.Text = "&Save"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Location = New System.Drawing.Point(328, 480)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "&Cancel"
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Navy
        Me.Label1.Location = New System.Drawing.Point(16, 48)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(128, 23)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "IP Address :"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Navy
        Me.Label2.Location = New System.Drawing.Point(16, 72)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(128, 23)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Port Number 1 :"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Navy
        Me.Label3.Location = New System.Drawing.Point(8, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(136, 23)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "IP Address for Client :"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.Navy
        Me.Label4.Location = New System.Drawing.Point(24, 72)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(120, 23)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "Port Number :"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.Navy
        Me.Label5.Location = New System.Drawing.Point(24, 144)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(120, 23)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "Database Name :"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.Color.Navy
        Me.Label6.Location = New System.Drawing.Point(24, 96)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(120, 23)
        Me.Label6.TabIndex = 6
        Me.Label6.Text = "Username :"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label7
        '
        Me.Label7.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.Navy
        Me.Label7.Location = New System.Drawing.Point(24, 120)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(120, 23)
        Me.Label7.TabIndex = 8
        Me.Label7.Text = "Password :"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'gbServerInfo
        '
        Me.gbServerInfo.Controls.Add(Me.txtUserControlPortNo)
        Me.gbServerInfo.Controls.Add(Me.lblUserControlPortNo)
        Me.gbServerInfo.Controls.Add(Me.txtServerName)
        Me.gbServerInfo.Controls.Add(Me.Label12)
        Me.gbServerInfo.Controls.Add(Me.txtServerPort)
        Me.gbServerInfo.Controls.Add(Me.txtServerIP)
        Me.gbServerInfo.Controls.Add(Me.Label2)
        Me.gbServerInfo.Controls.Add(Me.Label1)
        Me.gbServerInfo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbServerInfo.ForeColor = System.Drawing.Color.Black
        Me.gbServerInfo.Location = New System.Drawing.Point(8, 8)
        Me.gbServerInfo.Name = "gbServerInfo"
        Me.gbServerInfo.Size = New System.Drawing.Size(400, 128)
        Me.gbServerInfo.TabIndex = 0
        Me.gbServerInfo.TabStop = False
        Me.gbServerInfo.Text = "Server Information :"
        '
        'txtUserControlPortNo
        '
        Me.txtUserControlPortNo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtUserControlPortNo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtUserControlPortNo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtUserControlPortNo.Location = New System.Drawing.Point(152, 96)
        Me.txtUserControlPortNo.Name = "txtUserControlPortNo"
        Me.txtUserControlPortNo.Size = New System.Drawing.Size(240, 21)
        Me.txtUserControlPortNo.TabIndex = 7
        Me.txtUserControlPortNo.Text = ""
        '
        'lblUserControlPortNo
        '
        Me.lblUserControlPortNo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblUserControlPortNo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUserControlPortNo.ForeColor = System.Drawing.Color.Navy
        Me.lblUserControlPortNo.Location = New System.Drawing.Point(16, 96)
        Me.lblUserControlPortNo.Name = "lblUserControlPortNo"
        Me.lblUserControlPortNo.Size = New System.Drawing.Size(128, 23)
        Me.lblUserControlPortNo.TabIndex = 6
        Me.lblUserControlPortNo.Text = "Port Number 2 :"
        Me.lblUserControlPortNo.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtServerName
        '
        Me.txtServerName.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtServerName.BackColor = System.Drawing.Color.LemonChiffon
        Me.txtServerName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtServerName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtServerName.Location = New System.Drawing.Point(152, 24)
        Me.txtServerName.Name = "txtServerName"
        Me.txtServerName.ReadOnly = True
        Me.txtServerName.Size = New System.Drawing.Size(240, 21)
        Me.txtServerName.TabIndex = 1
        Me.txtServerName.Text = ""
        '
        'Label12
        '
        Me.Label12.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label12.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.ForeColor = System.Drawing.Color.Navy
        Me.Label12.Location = New System.Drawing.Point(16, 24)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(128, 23)
        Me.Label12.TabIndex = 0
        Me.Label12.Text = "Server Name :"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtServerPort
        '
        Me.txtServerPort.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtServerPort.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtServerPort.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtServerPort.Location = New System.Drawing.Point(152, 72)
        Me.txtServerPort.Name = "txtServerPort"
        Me.txtServerPort.Size = New System.Drawing.Size(240, 21)
        Me.txtServerPort.TabIndex = 5
        Me.txtServerPort.Text = ""
        '
        'txtServerIP
        '
        Me.txtServerIP.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtServerIP.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtServerIP.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtServerIP.Location = New System.Drawing.Point(152, 48)
        Me.txtServerIP.Name = "txtServerIP"
        Me.txtServerIP.Size = New System.Drawing.Size(240, 21)
        Me.txtServerIP.TabIndex = 3
        Me.txtServerIP.Text = ""
        '
        'gbDBServerInfo
        '
        Me.gbDBServerInfo.Controls.Add(Me.txtDBServerIP_Server)
        Me.gbDBServerInfo.Controls.Add(Me.Label8)
        Me.gbDBServerInfo.Controls.Add(Me.txtDBServerPassword)
        Me.gbDBServerInfo.Controls.Add(Me.txtDBServerUsername)
        Me.gbDBServerInfo.Controls.Add(Me.txtDatabaseName)
        Me.gbDBServerInfo.Controls.Add(Me.txtDBServerPort)
        Me.gbDBServerInfo.Controls.Add(Me.txtDBServerIP_Client)
        Me.gbDBServerInfo.Controls.Add(Me.Label4)
        Me.gbDBServerInfo.Controls.Add(Me.Label5)
        Me.gbDBServerInfo.Controls.Add(Me.Label3)
        Me.gbDBServerInfo.Controls.Add(Me.Label6)
        Me.gbDBServerInfo.Controls.Add(Me.Label7)
        Me.gbDBServerInfo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbDBServerInfo.ForeColor = System.Drawing.Color.Black
        Me.gbDBServerInfo.Location = New System.Drawing.Point(8, 144)
        Me.gbDBServerInfo.Name = "gbDBServerInfo"
        Me.gbDBServerInfo.Size = New System.Drawing.Size(400, 176)
        Me.gbDBServerInfo.TabIndex = 1
        Me.gbDBServerInfo.TabStop = False
        Me.gbDBServerInfo.Text = "SQL Server Information :"
        '
        'txtDBServerIP_Server
        '
        Me.txtDBServerIP_Server.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDBServerIP_Server.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDBServerIP_Server.Location = New System.Drawing.Point(152, 24)
        Me.txtDBServerIP_Server.Name = "txtDBServerIP_Server"
        Me.txtDBServerIP_Server.Size = New System.Drawing.Size(240, 21)
        Me.txtDBServerIP_Server.TabIndex = 1
        Me.txtDBServerIP_Server.Text = ""
        '
        'Label8
        '
        Me.Label8.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.Navy
        Me.Label8.Location = New System.Drawing.Point(8, 24)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(136, 23)
        Me.Label8.TabIndex = 0
        Me.Label8.Text = "IP Address for Server :"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtDBServerPassword
        '
        Me.txtDBServerPassword.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDBServerPassword.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDBServerPassword.Location = New System.Drawing.Point(152, 120)
        Me.txtDBServerPassword.Name = "txtDBServerPassword"
        Me.txtDBServerPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtDBServerPassword.Size = New System.Drawing.Size(240, 21)
        Me.txtDBServerPassword.TabIndex = 9
        Me.txtDBServerPassword.Text = ""
        '
        'txtDBServerUsername
        '
        Me.txtDBServerUsername.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDBServerUsername.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDBServerUsername.Location = New System.Drawing.Point(152, 96)
        Me.txtDBServerUsername.Name = "txtDBServerUsername"
        Me.txtDBServerUsername.Size = New System.Drawing.Size(240, 21)
        Me.txtDBServerUsername.TabIndex = 7
        Me.txtDBServerUsername.Text = ""
        '
        'txtDatabaseName
        '
        Me.txtDatabaseName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDatabaseName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDatabaseName.Location = New System.Drawing.Point(152, 144)
        Me.txtDatabaseName.Name = "txtDatabaseName"
        Me.txtDatabaseName.Size = New System.Drawing.Size(240, 21)
        Me.txtDatabaseName.TabIndex = 11
        Me.txtDatabaseName.Text = ""
        '
        'txtDBServerPort
        '
        Me.txtDBServerPort.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDBServerPort.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDBServerPort.Location = New System.Drawing.Point(152, 72)
        Me.txtDBServerPort.Name = "txtDBServerPort"
        Me.txtDBServerPort.Size = New System.Drawing.Size(240, 21)
        Me.txtDBServerPort.TabIndex = 5
        Me.txtDBServerPort.Text = ""
        '
        'txtDBServerIP_Client
        '
        Me.txtDBServerIP_Client.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDBServerIP_Client.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDBServerIP_Client.Location = New System.Drawing.Point(152, 48)
        Me.txtDBServerIP_Client.Name = "txtDBServerIP_Client"
        Me.txtDBServerIP_Client.Size = New System.Drawing.Size(240, 21)
        Me.txtDBServerIP_Client.TabIndex = 3
        Me.txtDBServerIP_Client.Text = ""
        '
        'gbLanguageInfo
        '
        Me.gbLanguageInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.gbLanguageInfo.Controls.Add(Me.cmbDefaultLanguage)
        Me.gbLanguageInfo.Controls.Add(Me.Label10)
        Me.gbLanguageInfo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbLanguageInfo.ForeColor = System.Drawing.Color.Black
        Me.gbLanguageInfo.Location = New System.Drawing.Point(8, 416)
        Me.gbLanguageInfo.Name = "gbLanguageInfo"
        Me.gbLanguageInfo.Size = New System.Drawing.Size(400, 48)
        Me.gbLanguageInfo.TabIndex = 3
        Me.gbLanguageInfo.TabStop = False
        Me.gbLanguageInfo.Text = "Language Infromation : "
        '
        'cmbDefaultLanguage
        '
        Me.cmbDefaultLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDefaultLanguage.Location = New System.Drawing.Point(152, 17)
        Me.cmbDefaultLanguage.Name = "cmbDefaultLanguage"
        Me.cmbDefaultLanguage.Size = New System.Drawing.Size(240, 21)
        Me.cmbDefaultLanguage.Sorted = True
        Me.cmbDefaultLanguage.TabIndex = 1
        '
        'Label10
        '
        Me.Label10.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.Color.Navy
        Me.Label10.Location = New System.Drawing.Point(16, 16)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(128, 23)
        Me.Label10.TabIndex = 0
        Me.Label10.Text = "Default Language : "
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'gbLicense
        '
        Me.gbLicense.Controls.Add(Me.txtLicenseKey)
        Me.gbLicense.Controls.Add(Me.txtActivationKey)
        Me.gbLicense.Controls.Add(Me.Label9)
        Me.gbLicense.Controls.Add(Me.Label11)
        Me.gbLicense.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbLicense.ForeColor = System.Drawing.Color.Black
        Me.gbLicense.Location = New System.Drawing.Point(8, 328)
        Me.gbLicense.Name = "gbLicense"
        Me.gbLicense.Size = New System.Drawing.Size(400, 80)
        Me.gbLicense.TabIndex = 2
        Me.gbLicense.TabStop = False
        Me.gbLicense.Text = "License Information :"
        '
        'txtLicenseKey
        '
        Me.txtLicenseKey.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtLicenseKey.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLicenseKey.Location = New System.Drawing.Point(152, 48)
        Me.txtLicenseKey.Name = "txtLicenseKey"
        Me.txtLicenseKey.Size = New System.Drawing.Size(240, 21)
        Me.txtLicenseKey.TabIndex = 3
        Me.txtLicenseKey.Text = ""
        '
        'txtActivationKey
        '
        Me.txtActivationKey.BackColor = System.Drawing.Color.LemonChiffon
        Me.txtActivationKey.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtActivationKey.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtActivationKey.Location = New System.Drawing.Point(152, 24)
        Me.txtActivationKey.Name = "txtActivationKey"
        Me.txtActivationKey.ReadOnly = True
        Me.txtActivationKey.Size = New System.Drawing.Size(240, 21)
        Me.txtActivationKey.TabIndex = 1
        Me.txtActivationKey.TabStop = False
        Me.txtActivationKey.Text = ""
        '
        'Label9
        '
        Me.Label9.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.Color.Navy
        Me.Label9.Location = New System.Drawing.Point(8, 48)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(136, 23)
        Me.Label9.TabIndex = 2
        Me.Label9.Text = "License Key :"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label11
        '
        Me.Label11.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.Color.Navy
        Me.Label11.Location = New System.Drawing.Point(16, 24)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(128, 23)
        Me.Label11.TabIndex = 0
        Me.Label11.Text = "Activation Key :"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'frmServerConfig_MSSQLSERVER
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(418, 512)
        Me.Controls.Add(Me.gbLicense)
        Me.Controls.Add(Me.gbDBServerInfo)
        Me.Controls.Add(Me.gbServerInfo)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.gbLanguageInfo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmServerConfig_MSSQLSERVER"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Server Configuration"
        Me.gbServerInfo.ResumeLayout(False)
        Me.gbDBServerInfo.ResumeLayout(False)
        Me.gbLanguageInfo.ResumeLayout(False)
        Me.gbLicense.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
