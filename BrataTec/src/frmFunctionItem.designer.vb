<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFunctionItem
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
    Friend WithEvents lblName As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents Panel1 As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents btnSave As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtName As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents txtTitle As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents lblType As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblTitle As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents cmbType As LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox
    Friend WithEvents txtType As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents lblLastUpdated As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents Label1 As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtNotes As LANTAVIA_DX_Controls.LANTAVIA_DX_Memobox
    Friend WithEvents lblLastUpdatedDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblName = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblTitle = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.Panel1 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel()
        Me.lblLastUpdatedDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.lblLastUpdated = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnSave = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.txtName = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.txtTitle = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.lblType = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.cmbType = New LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox()
        Me.txtType = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.Label1 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtNotes = New LANTAVIA_DX_Controls.LANTAVIA_DX_Memobox()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblName
        '
        Me.lblName.Location = New System.Drawing.Point(13, 36)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(49, 20)
        Me.lblName.TabIndex = 2
        Me.lblName.Text = "Name"
        Me.lblName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTitle
        '
        Me.lblTitle.Location = New System.Drawing.Point(10, 11)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(49, 20)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "Title"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.lblLastUpdatedDate)
        Me.Panel1.Controls.Add(Me.lblLastUpdated)
        Me.Panel1.Controls.Add(Me.btnSave)
        Me.Panel1.Controls.Add(Me.btnExit)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 239)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(391, 33)
        Me.Panel1.TabIndex = 9
        '
        'lblLastUpdatedDate
        '
        Me.lblLastUpdatedDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLastUpdatedDate.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblLastUpdatedDate.Location = New System.Drawing.Point(102, 5)
        Me.lblLastUpdatedDate.Name = "lblLastUpdatedDate"
        Me.lblLastUpdatedDate.Size = New System.Drawing.Size(129, 23)
        Me.lblLastUpdatedDate.TabIndex = 1
        Me.lblLastUpdatedDate.Tag = "DATE_AndTime"
        Me.lblLastUpdatedDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLastUpdated
        '
        Me.lblLastUpdated.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLastUpdated.Location = New System.Drawing.Point(5, 5)
        Me.lblLastUpdated.Name = "lblLastUpdated"
        Me.lblLastUpdated.Size = New System.Drawing.Size(82, 23)
        Me.lblLastUpdated.TabIndex = 0
        Me.lblLastUpdated.Text = "Last Updated"
        Me.lblLastUpdated.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Location = New System.Drawing.Point(244, 5)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(66, 23)
        Me.btnSave.TabIndex = 2
        Me.btnSave.Text = "&Save"
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Location = New System.Drawing.Point(317, 5)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(66, 23)
        Me.btnExit.TabIndex = 3
        Me.btnExit.Text = "E&xit"
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(73, 36)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(239, 20)
        Me.txtName.TabIndex = 3
        '
        'txtTitle
        '
        Me.txtTitle.Location = New System.Drawing.Point(73, 11)
        Me.txtTitle.Name = "txtTitle"
        Me.txtTitle.Size = New System.Drawing.Size(239, 20)
        Me.txtTitle.TabIndex = 1
        '
        'lblType
        '
        Me.lblType.Location = New System.Drawing.Point(10, 60)
        Me.lblType.Name = "lblType"
        Me.lblType.Size = New System.Drawing.Size(49, 21)
        Me.lblType.TabIndex = 4
        Me.lblType.Text = "Type"
        Me.lblType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmbType
        '
        Me.cmbType.Location = New System.Drawing.Point(73, 60)
        Me.cmbType.Name = "cmbType"
        Me.cmbType.Size = New System.Drawing.Size(239, 21)
        Me.cmbType.TabIndex = 5
        '
        'txtType
        '
        Me.txtType.Location = New System.Drawing.Point(200, 63)
        Me.txtType.Name = "txtType"
        Me.txtType.Size = New System.Drawing.Size(120, 20)
        Me.txtType.TabIndex = 6
        Me.txtType.Visible = False
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(13, 97)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(297, 20)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Release Notes (for internal scripting assistance)"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtNotes
        '
        Me.txtNotes.Location = New System.Drawing.Point(16, 120)
        Me.txtNotes.Multiline = True
        Me.txtNotes.Name = "txtNotes"
        Me.txtNotes.Size = New System.Drawing.Size(296, 102)
        Me.txtNotes.TabIndex = 8
        '
        'frmFunctionItem
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(391, 272)
        Me.Controls.Add(Me.cmbType)
        Me.Controls.Add(Me.lblType)
        Me.Controls.Add(Me.txtTitle)
        Me.Controls.Add(Me.txtNotes)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.txtType)
        Me.Name = "frmFunctionItem"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmFunctionItem"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
