<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmClientPreferences
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            If Not _lblDisplay Is Nothing Then _lblDisplay.Dispose()
            If Not _txtTextBox Is Nothing Then _txtTextBox.Dispose()
            If Not _btnBrowse Is Nothing Then _btnBrowse.Dispose()
            If Not _chkHide Is Nothing Then _chkHide.Dispose()
            If Not _chkMandatory Is Nothing Then _chkMandatory.Dispose()
            If Not _lblNotes Is Nothing Then _lblNotes.Dispose()
            If Not _ttpDisplayNotes Is Nothing Then _ttpDisplayNotes.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Panel1 As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnSave As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblLastUpdatedDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblLastUpdated As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblName As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents cmsClientPrefOptions As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuShowDetails As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlControls As System.Windows.Forms.Panel
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Panel1 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.lblLastUpdatedDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblLastUpdated = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnSave = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.pnlControls = New System.Windows.Forms.Panel()
        Me.lblName = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.cmsClientPrefOptions = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuShowDetails = New System.Windows.Forms.ToolStripMenuItem()
        Me.Panel1.SuspendLayout()
        Me.cmsClientPrefOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.lblLastUpdatedDate)
        Me.Panel1.Controls.Add(Me.lblLastUpdated)
        Me.Panel1.Controls.Add(Me.btnExit)
        Me.Panel1.Controls.Add(Me.btnSave)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 429)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(754, 41)
        Me.Panel1.TabIndex = 1
        '
        'lblLastUpdatedDate
        '
        Me.lblLastUpdatedDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLastUpdatedDate.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblLastUpdatedDate.Appearance.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblLastUpdatedDate.Appearance.Options.UseFont = True
        Me.lblLastUpdatedDate.Appearance.Options.UseForeColor = True
        Me.lblLastUpdatedDate.Appearance.Options.UseTextOptions = True
        Me.lblLastUpdatedDate.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.lblLastUpdatedDate.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblLastUpdatedDate.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Horizontal
        Me.lblLastUpdatedDate.Image = Nothing
        Me.lblLastUpdatedDate.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblLastUpdatedDate.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblLastUpdatedDate.Location = New System.Drawing.Point(152, 10)
        Me.lblLastUpdatedDate.Name = "lblLastUpdatedDate"
        Me.lblLastUpdatedDate.Size = New System.Drawing.Size(180, 26)
        Me.lblLastUpdatedDate.TabIndex = 1
        Me.lblLastUpdatedDate.Tag = "DATE_AndTime"
        Me.lblLastUpdatedDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLastUpdated
        '
        Me.lblLastUpdated.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLastUpdated.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblLastUpdated.Appearance.Options.UseFont = True
        Me.lblLastUpdated.Appearance.Options.UseTextOptions = True
        Me.lblLastUpdated.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lblLastUpdated.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblLastUpdated.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Horizontal
        Me.lblLastUpdated.Image = Nothing
        Me.lblLastUpdated.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblLastUpdated.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblLastUpdated.Location = New System.Drawing.Point(32, 10)
        Me.lblLastUpdated.Name = "lblLastUpdated"
        Me.lblLastUpdated.Size = New System.Drawing.Size(110, 26)
        Me.lblLastUpdated.TabIndex = 0
        Me.lblLastUpdated.Text = "Last Updated"
        Me.lblLastUpdated.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Appearance.Options.UseFont = True
        Me.btnExit.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnExit.Location = New System.Drawing.Point(670, 10)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 26)
        Me.btnExit.TabIndex = 3
        Me.btnExit.Text = "E&xit"
        Me.btnExit.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnExit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Appearance.Options.UseFont = True
        Me.btnSave.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSave.Location = New System.Drawing.Point(589, 10)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(72, 26)
        Me.btnSave.TabIndex = 2
        Me.btnSave.Text = "&Save"
        Me.btnSave.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnSave.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'pnlControls
        '
        Me.pnlControls.AutoScroll = True
        Me.pnlControls.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlControls.Location = New System.Drawing.Point(0, 26)
        Me.pnlControls.Name = "pnlControls"
        Me.pnlControls.Size = New System.Drawing.Size(754, 403)
        Me.pnlControls.TabIndex = 2
        '
        'lblName
        '
        Me.lblName.Appearance.BackColor = System.Drawing.Color.White
        Me.lblName.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblName.Appearance.Options.UseBackColor = True
        Me.lblName.Appearance.Options.UseFont = True
        Me.lblName.Appearance.Options.UseTextOptions = True
        Me.lblName.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.lblName.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblName.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Horizontal
        Me.lblName.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
        Me.lblName.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblName.Image = Nothing
        Me.lblName.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblName.Location = New System.Drawing.Point(0, 0)
        Me.lblName.Name = "lblName"
        Me.lblName.Padding = New System.Windows.Forms.Padding(50, 0, 0, 0)
        Me.lblName.Size = New System.Drawing.Size(754, 26)
        Me.lblName.TabIndex = 1
        Me.lblName.Text = "lblName"
        Me.lblName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmsClientPrefOptions
        '
        Me.cmsClientPrefOptions.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuShowDetails})
        Me.cmsClientPrefOptions.Name = "cmsClientPrefOptions"
        Me.cmsClientPrefOptions.Size = New System.Drawing.Size(142, 26)
        '
        'mnuShowDetails
        '
        Me.mnuShowDetails.Name = "mnuShowDetails"
        Me.mnuShowDetails.Size = New System.Drawing.Size(141, 22)
        Me.mnuShowDetails.Text = "Show Details"
        '
        'frmClientPreferences
        '
        Me.Appearance.Options.UseFont = True
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(754, 470)
        Me.Controls.Add(Me.pnlControls)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "frmClientPreferences"
        Me.Text = "Client Preferences"
        Me.Theme = LANTAVIA_DX_Controls.enumTheme.Office_2010_Black
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.Panel1.ResumeLayout(False)
        Me.cmsClientPrefOptions.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
