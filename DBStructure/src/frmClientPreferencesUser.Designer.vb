Partial Class frmClientPreferencesUser
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
            If _ttpDisplayNotes IsNot Nothing Then
                _ttpDisplayNotes.Dispose()
            End If
            If _lblDisplay IsNot Nothing Then
                _lblDisplay.Dispose()
            End If
            If _txtTextBox IsNot Nothing Then
                _txtTextBox.Dispose()
            End If
            If _btnBrowse IsNot Nothing Then
                _btnBrowse.Dispose()
            End If
            If _chkHide IsNot Nothing Then
                _chkHide.Dispose()
            End If
            If _chkMandatory IsNot Nothing Then
                _chkMandatory.Dispose()
            End If
            If _lblNotes IsNot Nothing Then
                _lblNotes.Dispose()
            End If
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
    Friend WithEvents pnlControls As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Panel1 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.lblLastUpdatedDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblLastUpdated = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnSave = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.pnlControls = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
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
        Me.Panel1.Location = New System.Drawing.Point(0, 432)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(754, 38)
        Me.Panel1.TabIndex = 1
        '
        'lblLastUpdatedDate
        '
        Me.lblLastUpdatedDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLastUpdatedDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblLastUpdatedDate.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblLastUpdatedDate.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblLastUpdatedDate.Location = New System.Drawing.Point(152, 9)
        Me.lblLastUpdatedDate.Name = "lblLastUpdatedDate"
        Me.lblLastUpdatedDate.Size = New System.Drawing.Size(180, 24)
        Me.lblLastUpdatedDate.TabIndex = 1
        Me.lblLastUpdatedDate.Tag = "DATE_AndTime"
        Me.lblLastUpdatedDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLastUpdated
        '
        Me.lblLastUpdated.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLastUpdated.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblLastUpdated.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblLastUpdated.Location = New System.Drawing.Point(32, 9)
        Me.lblLastUpdated.Name = "lblLastUpdated"
        Me.lblLastUpdated.Size = New System.Drawing.Size(110, 24)
        Me.lblLastUpdated.TabIndex = 0
        Me.lblLastUpdated.Text = "Last Updated"
        Me.lblLastUpdated.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Location = New System.Drawing.Point(670, 9)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 3
        Me.btnExit.Text = "E&xit"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Location = New System.Drawing.Point(589, 9)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(72, 24)
        Me.btnSave.TabIndex = 2
        Me.btnSave.Text = "&Save"
        '
        'pnlControls
        '
        Me.pnlControls.AutoScroll = True
        Me.pnlControls.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlControls.Location = New System.Drawing.Point(0, 24)
        Me.pnlControls.Name = "pnlControls"
        Me.pnlControls.Size = New System.Drawing.Size(754, 408)
        Me.pnlControls.TabIndex = 2
        '
        'lblName
        '
        Me.lblName.BackColor = System.Drawing.Color.White
        Me.lblName.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
        Me.lblName.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblName.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblName.Location = New System.Drawing.Point(0, 0)
        Me.lblName.Name = "lblName"
        Me.lblName.Padding = New System.Windows.Forms.Padding(50, 0, 0, 0)
        Me.lblName.Size = New System.Drawing.Size(754, 24)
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
        'frmClientPreferencesUser
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(754, 470)
        Me.Controls.Add(Me.pnlControls)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "frmClientPreferencesUser"
        Me.Text = "Maintainable Client Preferences"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.Panel1.ResumeLayout(False)
        Me.cmsClientPrefOptions.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
