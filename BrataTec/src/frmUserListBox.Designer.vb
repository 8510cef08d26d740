Partial Class frmUserListBox
    Inherits AdvancedSearch.Listing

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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents chkActive As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.chkActive = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
        CType(Me.pnButtons, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnButtons.SuspendLayout()
        CType(Me.GBoxSearch, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GBoxSearch.SuspendLayout()
        CType(Me.lstCondition, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSearch.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkActive.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnButtons
        '
        Me.pnButtons.Controls.Add(Me.chkActive)
        Me.pnButtons.Location = New System.Drawing.Point(0, 449)
        Me.pnButtons.Size = New System.Drawing.Size(837, 43)
        Me.pnButtons.Theme = LANTAVIA_DX_Controls.enumTheme.Silver_Grey
        Me.pnButtons.Controls.SetChildIndex(Me.btnLegendAtBottom, 0)
        Me.pnButtons.Controls.SetChildIndex(Me.chkActive, 0)
        Me.pnButtons.Controls.SetChildIndex(Me.btnReport, 0)
        Me.pnButtons.Controls.SetChildIndex(Me.btnExit, 0)
        Me.pnButtons.Controls.SetChildIndex(Me.btnExport, 0)
        Me.pnButtons.Controls.SetChildIndex(Me.btnSelect, 0)
        '
        'btnReport
        '
        Me.btnReport.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnReport.Appearance.Options.UseFont = True
        Me.btnReport.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.btnReport.Location = New System.Drawing.Point(680, 9)
        Me.btnReport.Size = New System.Drawing.Size(72, 25)
        Me.btnReport.Theme = LANTAVIA_DX_Controls.enumTheme.Silver_Grey
        '
        'btnExport
        '
        Me.btnExport.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExport.Appearance.Options.UseFont = True
        Me.btnExport.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.btnExport.Location = New System.Drawing.Point(603, 9)
        Me.btnExport.Size = New System.Drawing.Size(72, 25)
        Me.btnExport.Theme = LANTAVIA_DX_Controls.enumTheme.Silver_Grey
        '
        'btnExit
        '
        Me.btnExit.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Appearance.Options.UseFont = True
        Me.btnExit.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.btnExit.Location = New System.Drawing.Point(757, 9)
        Me.btnExit.Size = New System.Drawing.Size(72, 25)
        Me.btnExit.Theme = LANTAVIA_DX_Controls.enumTheme.Silver_Grey
        '
        'btnSelect
        '
        Me.btnSelect.Appearance.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSelect.Appearance.Options.UseFont = True
        Me.btnSelect.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.btnSelect.Location = New System.Drawing.Point(526, 9)
        Me.btnSelect.Size = New System.Drawing.Size(72, 25)
        Me.btnSelect.Theme = LANTAVIA_DX_Controls.enumTheme.Silver_Grey
        '
        'GBoxSearch
        '
        Me.GBoxSearch.Size = New System.Drawing.Size(827, 99)
        Me.GBoxSearch.Theme = LANTAVIA_DX_Controls.enumTheme.Silver_Grey
        '
        'lstCondition
        '
        Me.lstCondition.Appearance.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstCondition.Appearance.Options.UseFont = True
        Me.lstCondition.DrawMode = System.Windows.Forms.TabDrawMode.OwnerDrawFixed
        Me.lstCondition.Location = New System.Drawing.Point(595, 43)
        Me.lstCondition.Size = New System.Drawing.Size(226, 46)
        Me.lstCondition.Theme = LANTAVIA_DX_Controls.enumTheme.Silver_Grey
        '
        'btnClrAdvSearch
        '
        Me.btnClrAdvSearch.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClrAdvSearch.Appearance.Options.UseFont = True
        Me.btnClrAdvSearch.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.btnClrAdvSearch.Location = New System.Drawing.Point(711, 15)
        Me.btnClrAdvSearch.Size = New System.Drawing.Size(110, 26)
        Me.btnClrAdvSearch.Theme = LANTAVIA_DX_Controls.enumTheme.Silver_Grey
        '
        'btnAdvSearch
        '
        Me.btnAdvSearch.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAdvSearch.Appearance.Options.UseFont = True
        Me.btnAdvSearch.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.btnAdvSearch.Location = New System.Drawing.Point(595, 15)
        Me.btnAdvSearch.Size = New System.Drawing.Size(110, 26)
        Me.btnAdvSearch.Theme = LANTAVIA_DX_Controls.enumTheme.Silver_Grey
        '
        'txtSearch
        '
        Me.txtSearch.Location = New System.Drawing.Point(184, 17)
        Me.txtSearch.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSearch.Properties.Appearance.Options.UseFont = True
        Me.txtSearch.Theme = LANTAVIA_DX_Controls.enumTheme.Silver_Grey
        '
        'btnLegendAtBottom
        '
        Me.btnLegendAtBottom.LegendStartPosition = LANTAVIAGrid.ILegendInfo.eLegendWindowStartupLocation.CenterScreen
        Me.btnLegendAtBottom.Size = New System.Drawing.Size(23, 25)
        '
        'btnLegend
        '
        Me.btnLegend.LegendStartPosition = LANTAVIAGrid.ILegendInfo.eLegendWindowStartupLocation.CenterScreen
        Me.btnLegend.Size = New System.Drawing.Size(23, 25)
        '
        'chkActive
        '
        Me.chkActive.AutoCheck = True
        Me.chkActive.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkActive.EditValue = True
        Me.chkActive.Location = New System.Drawing.Point(8, 13)
        Me.chkActive.Name = "chkActive"
        Me.chkActive.Properties.Caption = "Active Only"
        Me.chkActive.Size = New System.Drawing.Size(91, 19)
        Me.chkActive.TabIndex = 8
        Me.chkActive.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmUserListBox
        '
        Me.Appearance.Options.UseFont = True
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(837, 492)
        Me.Name = "frmUserListBox"
        Me.Theme = LANTAVIA_DX_Controls.enumTheme.Silver_Grey
        CType(Me.pnButtons, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnButtons.ResumeLayout(False)
        CType(Me.GBoxSearch, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GBoxSearch.ResumeLayout(False)
        CType(Me.lstCondition, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSearch.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkActive.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
