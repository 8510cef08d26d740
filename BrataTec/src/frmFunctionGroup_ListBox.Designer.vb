<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFunctionGroup_ListBox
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
    Friend WithEvents chkActive As System.Windows.Forms.CheckBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.chkActive = New System.Windows.Forms.CheckBox
        Me.pnButtons.SuspendLayout()
        Me.GBoxSearch.SuspendLayout()
        CType(Me.dgListing, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnButtons
        '
        Me.pnButtons.Controls.Add(Me.chkActive)
        Me.pnButtons.Size = New System.Drawing.Size(848, 40)
        Me.pnButtons.Controls.SetChildIndex(Me.btnLegendAtBottom, 0)
        Me.pnButtons.Controls.SetChildIndex(Me.chkActive, 0)
        Me.pnButtons.Controls.SetChildIndex(Me.btnReport, 0)
        Me.pnButtons.Controls.SetChildIndex(Me.btnExit, 0)
        Me.pnButtons.Controls.SetChildIndex(Me.btnExport, 0)
        Me.pnButtons.Controls.SetChildIndex(Me.btnSelect, 0)
        '
        'btnReport
        '
        Me.btnReport.Location = New System.Drawing.Point(688, 8)
        '
        'btnExport
        '
        Me.btnExport.Location = New System.Drawing.Point(611, 8)
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(765, 8)
        '
        'btnSelect
        '
        Me.btnSelect.Location = New System.Drawing.Point(534, 8)
        '
        'GBoxSearch
        '
        Me.GBoxSearch.Size = New System.Drawing.Size(832, 92)
        '
        'dgListing
        '
        Me.dgListing.Size = New System.Drawing.Size(832, 335)
        '
        'btnLegendAtBottom
        '
        Me.btnLegendAtBottom.LegendStartPosition = LANTAVIAGrid.ILegendInfo.eLegendWindowStartupLocation.CenterScreen
        '
        'btnLegend
        '
        Me.btnLegend.LegendStartPosition = LANTAVIAGrid.ILegendInfo.eLegendWindowStartupLocation.CenterScreen
        '
        'chkActive
        '
        Me.chkActive.Checked = True
        Me.chkActive.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkActive.Location = New System.Drawing.Point(7, 12)
        Me.chkActive.Name = "chkActive"
        Me.chkActive.Size = New System.Drawing.Size(91, 18)
        Me.chkActive.TabIndex = 8
        Me.chkActive.Text = "Active Only"
        '
        'frmFunctionGroup_ListBox
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(848, 492)
        Me.Name = "frmFunctionGroup_ListBox"
        Me.pnButtons.ResumeLayout(False)
        Me.GBoxSearch.ResumeLayout(False)
        Me.GBoxSearch.PerformLayout()
        CType(Me.dgListing, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
