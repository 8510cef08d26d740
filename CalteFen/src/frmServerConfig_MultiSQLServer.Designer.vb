<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmServerConfig_MultiSQLServer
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmServerConfig_MultiSQLServer))
        Me.gbServerInfo = New System.Windows.Forms.GroupBox()
        Me.txtUserControlPortNo = New System.Windows.Forms.TextBox()
        Me.lblUserControlPortNo = New System.Windows.Forms.Label()
        Me.txtServerName = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtServerPort = New System.Windows.Forms.TextBox()
        Me.txtServerIP = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.gbDBServerInfo = New System.Windows.Forms.GroupBox()
        Me.grdDatabases = New LANTAVIAGrid.XtraDBGrid()
        Me.gdvDatabases = New LANTAVIAGrid.XtraDBGridView()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnEdit = New System.Windows.Forms.Button()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.gbLicense = New System.Windows.Forms.GroupBox()
        Me.txtLicenseKey = New System.Windows.Forms.TextBox()
        Me.txtActivationKey = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.gbServerInfo.SuspendLayout
        Me.gbDBServerInfo.SuspendLayout
        CType(Me.grdDatabases,System.ComponentModel.ISupportInitialize).BeginInit
        CType(Me.gdvDatabases,System.ComponentModel.ISupportInitialize).BeginInit
        Me.gbLicense.SuspendLayout
        Me.SuspendLayout
        '
        'gbServerInfo
        '
        Me.gbServerInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.gbServerInfo.Controls.Add(Me.txtUserControlPortNo)
        Me.gbServerInfo.Controls.Add(Me.lblUserControlPortNo)
        Me.gbServerInfo.Controls.Add(Me.txtServerName)
        Me.gbServerInfo.Controls.Add(Me.Label12)
        Me.gbServerInfo.Controls.Add(Me.txtServerPort)
        Me.gbServerInfo.Controls.Add(Me.txtServerIP)
        Me.gbServerInfo.Controls.Add(Me.Label2)
        Me.gbServerInfo.Controls.Add(Me.Label1)
        Me.gbServerInfo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.gbServerInfo.ForeColor = System.Drawing.Color.Black
        Me.gbServerInfo.Location = New System.Drawing.Point(8, 3)
        Me.gbServerInfo.Name = "gbServerInfo"
        Me.gbServerInfo.Size = New System.Drawing.Size(499, 123)
        Me.gbServerInfo.TabIndex = 1
        Me.gbServerInfo.TabStop = false
        Me.gbServerInfo.Text = "Server Information :"
        '
        'txtUserControlPortNo
        '
        Me.txtUserControlPortNo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtUserControlPortNo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtUserControlPortNo.Location = New System.Drawing.Point(154, 90)
        Me.txtUserControlPortNo.Name = "txtUserControlPortNo"
        Me.txtUserControlPortNo.Size = New System.Drawing.Size(240, 21)
        Me.txtUserControlPortNo.TabIndex = 7
        '
        'lblUserControlPortNo
        '
        Me.lblUserControlPortNo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblUserControlPortNo.ForeColor = System.Drawing.Color.Navy
        Me.lblUserControlPortNo.Location = New System.Drawing.Point(18, 90)
        Me.lblUserControlPortNo.Name = "lblUserControlPortNo"
        Me.lblUserControlPortNo.Size = New System.Drawing.Size(128, 23)
        Me.lblUserControlPortNo.TabIndex = 6
        Me.lblUserControlPortNo.Text = "Port Number 2 :"
        Me.lblUserControlPortNo.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtServerName
        '
        Me.txtServerName.BackColor = System.Drawing.Color.LemonChiffon
        Me.txtServerName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtServerName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtServerName.Location = New System.Drawing.Point(154, 18)
        Me.txtServerName.Name = "txtServerName"
        Me.txtServerName.ReadOnly = true
        Me.txtServerName.Size = New System.Drawing.Size(240, 21)
        Me.txtServerName.TabIndex = 1
        '
        'Label12
        '
        Me.Label12.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label12.ForeColor = System.Drawing.Color.Navy
        Me.Label12.Location = New System.Drawing.Point(18, 18)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(128, 23)
        Me.Label12.TabIndex = 0
        Me.Label12.Text = "Server Name :"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtServerPort
        '
        Me.txtServerPort.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtServerPort.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtServerPort.Location = New System.Drawing.Point(154, 66)
        Me.txtServerPort.Name = "txtServerPort"
        Me.txtServerPort.Size = New System.Drawing.Size(240, 21)
        Me.txtServerPort.TabIndex = 5
        '
        'txtServerIP
        '
        Me.txtServerIP.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtServerIP.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtServerIP.Location = New System.Drawing.Point(154, 42)
        Me.txtServerIP.Name = "txtServerIP"
        Me.txtServerIP.Size = New System.Drawing.Size(240, 21)
        Me.txtServerIP.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Navy
        Me.Label2.Location = New System.Drawing.Point(18, 66)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(128, 23)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Port Number 1 :"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Navy
        Me.Label1.Location = New System.Drawing.Point(18, 42)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(128, 23)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "IP Address :"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'gbDBServerInfo
        '
        Me.gbDBServerInfo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom)  _
            Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.gbDBServerInfo.Controls.Add(Me.grdDatabases)
        Me.gbDBServerInfo.Controls.Add(Me.btnDelete)
        Me.gbDBServerInfo.Controls.Add(Me.btnEdit)
        Me.gbDBServerInfo.Controls.Add(Me.btnAdd)
        Me.gbDBServerInfo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.gbDBServerInfo.ForeColor = System.Drawing.Color.Black
        Me.gbDBServerInfo.Location = New System.Drawing.Point(8, 218)
        Me.gbDBServerInfo.Name = "gbDBServerInfo"
        Me.gbDBServerInfo.Size = New System.Drawing.Size(499, 189)
        Me.gbDBServerInfo.TabIndex = 2
        Me.gbDBServerInfo.TabStop = false
        Me.gbDBServerInfo.Text = "SQL Server Configurations :"
        '
        'grdDatabases
        '
        Me.grdDatabases.AllowSorting = false
        Me.grdDatabases.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom)  _
            Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.grdDatabases.AutoFillGridColumnInfo = false
        Me.grdDatabases.ColourCache = CType(resources.GetObject("grdDatabases.ColourCache"),System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        Me.grdDatabases.FieldCalculationObject = Nothing
        Me.grdDatabases.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdDatabases.GridColumnInfo = Nothing
        Me.grdDatabases.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdDatabases.Location = New System.Drawing.Point(6, 20)
        Me.grdDatabases.LookAndFeel.SkinName = "DevExpress Style"
        Me.grdDatabases.LookAndFeel.UseDefaultLookAndFeel = false
        Me.grdDatabases.MainView = Me.gdvDatabases
        Me.grdDatabases.Name = "grdDatabases"
        Me.grdDatabases.QueryObject = Nothing
        Me.grdDatabases.ShowTopRow = 0L
        Me.grdDatabases.Size = New System.Drawing.Size(487, 136)
        Me.grdDatabases.TabIndex = 9
        Me.grdDatabases.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvDatabases})
        '
        'gdvDatabases
        '
        Me.gdvDatabases.AllowDetailRowResizing = true
        Me.gdvDatabases.DontAutoResizeGridConfig = false
        Me.gdvDatabases.GridControl = Me.grdDatabases
        Me.gdvDatabases.GridInit = Nothing
        Me.gdvDatabases.Name = "gdvDatabases"
        Me.gdvDatabases.OptionsBehavior.FocusLeaveOnTab = true
        Me.gdvDatabases.OptionsCustomization.AllowFilter = false
        Me.gdvDatabases.OptionsCustomization.AllowGroup = false
        Me.gdvDatabases.OptionsCustomization.AllowQuickHideColumns = false
        Me.gdvDatabases.OptionsCustomization.AllowSort = false
        Me.gdvDatabases.OptionsNavigation.EnterMoveNextColumn = true
        Me.gdvDatabases.OptionsNavigation.UseTabKey = false
        Me.gdvDatabases.OptionsView.ShowGroupPanel = false
        Me.gdvDatabases.OptionsView.ShowIndicator = false
        Me.gdvDatabases.ShowBackColourOnSelectedRows = false
        '
        'btnDelete
        '
        Me.btnDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left),System.Windows.Forms.AnchorStyles)
        Me.btnDelete.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.btnDelete.Location = New System.Drawing.Point(167, 160)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(75, 23)
        Me.btnDelete.TabIndex = 9
        Me.btnDelete.Text = "&Delete"
        '
        'btnEdit
        '
        Me.btnEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left),System.Windows.Forms.AnchorStyles)
        Me.btnEdit.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.btnEdit.Location = New System.Drawing.Point(86, 160)
        Me.btnEdit.Name = "btnEdit"
        Me.btnEdit.Size = New System.Drawing.Size(75, 23)
        Me.btnEdit.TabIndex = 9
        Me.btnEdit.Text = "&Edit"
        '
        'btnAdd
        '
        Me.btnAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left),System.Windows.Forms.AnchorStyles)
        Me.btnAdd.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.btnAdd.Location = New System.Drawing.Point(6, 160)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(75, 23)
        Me.btnAdd.TabIndex = 8
        Me.btnAdd.Text = "&Add"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.btnCancel.Location = New System.Drawing.Point(432, 413)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Text = "&Cancel"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.btnSave.Location = New System.Drawing.Point(352, 413)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.TabIndex = 6
        Me.btnSave.Text = "&Save"
        '
        'gbLicense
        '
        Me.gbLicense.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.gbLicense.Controls.Add(Me.txtLicenseKey)
        Me.gbLicense.Controls.Add(Me.txtActivationKey)
        Me.gbLicense.Controls.Add(Me.Label9)
        Me.gbLicense.Controls.Add(Me.Label11)
        Me.gbLicense.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.gbLicense.ForeColor = System.Drawing.Color.Black
        Me.gbLicense.Location = New System.Drawing.Point(8, 132)
        Me.gbLicense.Name = "gbLicense"
        Me.gbLicense.Size = New System.Drawing.Size(499, 80)
        Me.gbLicense.TabIndex = 8
        Me.gbLicense.TabStop = false
        Me.gbLicense.Text = "License Information :"
        '
        'txtLicenseKey
        '
        Me.txtLicenseKey.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtLicenseKey.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtLicenseKey.Location = New System.Drawing.Point(152, 48)
        Me.txtLicenseKey.Name = "txtLicenseKey"
        Me.txtLicenseKey.Size = New System.Drawing.Size(240, 21)
        Me.txtLicenseKey.TabIndex = 3
        '
        'txtActivationKey
        '
        Me.txtActivationKey.BackColor = System.Drawing.Color.LemonChiffon
        Me.txtActivationKey.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtActivationKey.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtActivationKey.Location = New System.Drawing.Point(152, 24)
        Me.txtActivationKey.Name = "txtActivationKey"
        Me.txtActivationKey.ReadOnly = true
        Me.txtActivationKey.Size = New System.Drawing.Size(240, 21)
        Me.txtActivationKey.TabIndex = 1
        Me.txtActivationKey.TabStop = false
        '
        'Label9
        '
        Me.Label9.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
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
        Me.Label11.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label11.ForeColor = System.Drawing.Color.Navy
        Me.Label11.Location = New System.Drawing.Point(16, 24)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(128, 23)
        Me.Label11.TabIndex = 0
        Me.Label11.Text = "Activation Key :"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'frmServerConfig_MultiSQLServer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(515, 448)
        Me.Controls.Add(Me.gbLicense)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.gbDBServerInfo)
        Me.Controls.Add(Me.gbServerInfo)
        Me.MaximizeBox = false
        Me.MinimizeBox = false
        Me.Name = "frmServerConfig_MultiSQLServer"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Server Configurations"
        Me.gbServerInfo.ResumeLayout(false)
        Me.gbServerInfo.PerformLayout
        Me.gbDBServerInfo.ResumeLayout(false)
        CType(Me.grdDatabases,System.ComponentModel.ISupportInitialize).EndInit
        CType(Me.gdvDatabases,System.ComponentModel.ISupportInitialize).EndInit
        Me.gbLicense.ResumeLayout(false)
        Me.gbLicense.PerformLayout
        Me.ResumeLayout(false)

End Sub
    Friend WithEvents gbServerInfo As System.Windows.Forms.GroupBox
    Friend WithEvents txtUserControlPortNo As System.Windows.Forms.TextBox
    Friend WithEvents lblUserControlPortNo As System.Windows.Forms.Label
    Friend WithEvents txtServerName As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents txtServerPort As System.Windows.Forms.TextBox
    Friend WithEvents txtServerIP As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents gbDBServerInfo As System.Windows.Forms.GroupBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents gbLicense As System.Windows.Forms.GroupBox
    Friend WithEvents txtLicenseKey As System.Windows.Forms.TextBox
    Friend WithEvents txtActivationKey As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents btnEdit As System.Windows.Forms.Button
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents grdDatabases As LANTAVIAGrid.XtraDBGrid
    Friend WithEvents gdvDatabases As LANTAVIAGrid.XtraDBGridView
End Class
