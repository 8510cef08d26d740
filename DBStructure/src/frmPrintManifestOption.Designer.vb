<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmPrintManifestOption
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents chkManifest As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents chkConsignment As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents chkClientInvoice As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents chkPickSlip As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents cmbManifestPrinter As LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox
    Friend WithEvents cmbConsignmentPrinter As LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox
    Friend WithEvents cmbClientInvoicePrinter As LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox
    Friend WithEvents cmbPickSlipPrinter As LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox
    Friend WithEvents grpCustomerOrderDocuments As LANTAVIA_DX_Controls.LANTAVIA_DX_Groupbox
    Friend WithEvents chkCategory As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents cmbCategoryPrinter As LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox
    Friend WithEvents btnOK As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnCancel As LANTAVIA_DX_Controls.LANTAVIA_DX_Button

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.chkManifest = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
        Me.chkConsignment = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
        Me.chkClientInvoice = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
        Me.chkPickSlip = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
        Me.cmbManifestPrinter = New LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox
        Me.cmbConsignmentPrinter = New LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox
        Me.cmbClientInvoicePrinter = New LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox
        Me.cmbPickSlipPrinter = New LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox
        Me.grpCustomerOrderDocuments = New LANTAVIA_DX_Controls.LANTAVIA_DX_Groupbox
        Me.chkCategory = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
        Me.cmbCategoryPrinter = New LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox
        Me.btnOK = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button
        Me.btnCancel = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button
        Me.grpCustomerOrderDocuments.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkManifest
        '
        Me.chkManifest.Location = New System.Drawing.Point(12, 12)
        Me.chkManifest.Name = "chkManifest"
        Me.chkManifest.Size = New System.Drawing.Size(150, 20)
        Me.chkManifest.Text = "Manifest"
        '
        'chkConsignment
        '
        Me.chkConsignment.Location = New System.Drawing.Point(12, 40)
        Me.chkConsignment.Name = "chkConsignment"
        Me.chkConsignment.Size = New System.Drawing.Size(150, 20)
        Me.chkConsignment.Text = "Consignments"
        '
        'chkClientInvoice
        '
        Me.chkClientInvoice.Location = New System.Drawing.Point(12, 68)
        Me.chkClientInvoice.Name = "chkClientInvoice"
        Me.chkClientInvoice.Size = New System.Drawing.Size(150, 20)
        Me.chkClientInvoice.Text = "Client Invoices"
        '
        'chkPickSlip
        '
        Me.chkPickSlip.Location = New System.Drawing.Point(12, 96)
        Me.chkPickSlip.Name = "chkPickSlip"
        Me.chkPickSlip.Size = New System.Drawing.Size(150, 20)
        Me.chkPickSlip.Text = "Pick Slips"
        '
        'cmbManifestPrinter
        '
        Me.cmbManifestPrinter.Location = New System.Drawing.Point(170, 12)
        Me.cmbManifestPrinter.Name = "cmbManifestPrinter"
        Me.cmbManifestPrinter.Size = New System.Drawing.Size(250, 20)
        '
        'cmbConsignmentPrinter
        '
        Me.cmbConsignmentPrinter.Location = New System.Drawing.Point(170, 40)
        Me.cmbConsignmentPrinter.Name = "cmbConsignmentPrinter"
        Me.cmbConsignmentPrinter.Size = New System.Drawing.Size(250, 20)
        '
        'cmbClientInvoicePrinter
        '
        Me.cmbClientInvoicePrinter.Location = New System.Drawing.Point(170, 68)
        Me.cmbClientInvoicePrinter.Name = "cmbClientInvoicePrinter"
        Me.cmbClientInvoicePrinter.Size = New System.Drawing.Size(250, 20)
        '
        'cmbPickSlipPrinter
        '
        Me.cmbPickSlipPrinter.Location = New System.Drawing.Point(170, 96)
        Me.cmbPickSlipPrinter.Name = "cmbPickSlipPrinter"
        Me.cmbPickSlipPrinter.Size = New System.Drawing.Size(250, 20)
        '
        'grpCustomerOrderDocuments
        '
        Me.grpCustomerOrderDocuments.Controls.Add(Me.chkCategory)
        Me.grpCustomerOrderDocuments.Controls.Add(Me.cmbCategoryPrinter)
        Me.grpCustomerOrderDocuments.Location = New System.Drawing.Point(12, 124)
        Me.grpCustomerOrderDocuments.Name = "grpCustomerOrderDocuments"
        Me.grpCustomerOrderDocuments.Size = New System.Drawing.Size(408, 60)
        Me.grpCustomerOrderDocuments.Text = "Customer Order Documents"
        Me.grpCustomerOrderDocuments.Visible = False
        '
        'chkCategory
        '
        Me.chkCategory.Location = New System.Drawing.Point(8, 28)
        Me.chkCategory.Name = "chkCategory"
        Me.chkCategory.Size = New System.Drawing.Size(142, 20)
        Me.chkCategory.Visible = False
        '
        'cmbCategoryPrinter
        '
        Me.cmbCategoryPrinter.Location = New System.Drawing.Point(158, 28)
        Me.cmbCategoryPrinter.Name = "cmbCategoryPrinter"
        Me.cmbCategoryPrinter.Size = New System.Drawing.Size(242, 20)
        Me.cmbCategoryPrinter.Visible = False
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(264, 192)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.Text = "&OK"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(345, 192)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.Text = "&Cancel"
        '
        'frmPrintManifestOption
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(432, 226)
        Me.Controls.Add(Me.chkManifest)
        Me.Controls.Add(Me.chkConsignment)
        Me.Controls.Add(Me.chkClientInvoice)
        Me.Controls.Add(Me.chkPickSlip)
        Me.Controls.Add(Me.cmbManifestPrinter)
        Me.Controls.Add(Me.cmbConsignmentPrinter)
        Me.Controls.Add(Me.cmbClientInvoicePrinter)
        Me.Controls.Add(Me.cmbPickSlipPrinter)
        Me.Controls.Add(Me.grpCustomerOrderDocuments)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPrintManifestOption"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Print Manifest"
        Me.grpCustomerOrderDocuments.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
