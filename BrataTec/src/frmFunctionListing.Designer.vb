<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFunctionListing
    Inherits AdvancedSearch.Listing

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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnButtons.SuspendLayout()
        Me.GBoxSearch.SuspendLayout()
        CType(Me.dgListing, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnButtons
        '
        Me.pnButtons.Location = New System.Drawing.Point(0, 485)
        Me.pnButtons.Size = New System.Drawing.Size(868, 40)
        '
        'btnReport
        '
        Me.btnReport.Location = New System.Drawing.Point(711, 8)
        '
        'btnExport
        '
        Me.btnExport.Location = New System.Drawing.Point(634, 8)
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(788, 8)
        '
        'btnSelect
        '
        Me.btnSelect.Location = New System.Drawing.Point(557, 8)
        '
        'GBoxSearch
        '
        Me.GBoxSearch.Size = New System.Drawing.Size(852, 92)
        '
        'lstCondition
        '
        Me.lstCondition.Location = New System.Drawing.Point(620, 40)
        '
        'btnClrAdvSearch
        '
        Me.btnClrAdvSearch.Location = New System.Drawing.Point(736, 14)
        '
        'btnAdvSearch
        '
        Me.btnAdvSearch.Location = New System.Drawing.Point(620, 14)
        '
        'dgListing
        '
        Me.dgListing.Size = New System.Drawing.Size(852, 368)
        '
        'btnLegendAtBottom
        '
        Me.btnLegendAtBottom.LegendStartPosition = LANTAVIAGrid.ILegendInfo.eLegendWindowStartupLocation.TopLeft
        '
        'btnLegend
        '
        Me.btnLegend.LegendStartPosition = LANTAVIAGrid.ILegendInfo.eLegendWindowStartupLocation.TopLeft
        '
        'frmFunctionListing
        '
        Me.ClientSize = New System.Drawing.Size(868, 525)
        Me.Name = "frmFunctionListing"
        Me.pnButtons.ResumeLayout(False)
        Me.GBoxSearch.ResumeLayout(False)
        Me.GBoxSearch.PerformLayout()
        CType(Me.dgListing, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
