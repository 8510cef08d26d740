''' <summary>
''' The dialog clsPrintManifest.PrintManifest shows before printing a manifest: which documents
''' to print (manifest, consignments, client invoices, pick slips, and the storage categories
''' that clsPrintManifest adds to grpCustomerOrderDocuments) and on which printer each goes.
''' </summary>
Public Class frmPrintManifestOption

    Private _typConnection As IConnectionVars
    Private _bPreviewManifest As Boolean = True

    Public Property ConnectionObject() As IConnectionVars
        Get
            Return _typConnection
        End Get
        Set(ByVal Value As IConnectionVars)
            _typConnection = Value
        End Set
    End Property

    ''' <summary>
    ''' True when the manifest is previewed rather than sent straight to a printer; the manifest
    ''' printer is then not needed.
    ''' </summary>
    Public Property PreviewManifest() As Boolean
        Get
            Return _bPreviewManifest
        End Get
        Set(ByVal Value As Boolean)
            _bPreviewManifest = Value
        End Set
    End Property

    Private Sub frmPrintManifestOption_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim sDefaultPrinter As String = New System.Drawing.Printing.PrinterSettings().PrinterName
            For Each cmbPrinter As LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox In {cmbManifestPrinter, cmbConsignmentPrinter, cmbClientInvoicePrinter, cmbPickSlipPrinter, cmbCategoryPrinter}
                cmbPrinter.Properties.Items.Clear()
                For Each sPrinter As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                    cmbPrinter.Properties.Items.Add(sPrinter)
                Next
                If cmbPrinter.Properties.Items.Contains(sDefaultPrinter) Then cmbPrinter.SelectedItem = sDefaultPrinter
            Next
            cmbManifestPrinter.Enabled = Not _bPreviewManifest
            SetPrinterEnabled()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub SetPrinterEnabled()
        cmbConsignmentPrinter.Enabled = chkConsignment.Checked
        cmbClientInvoicePrinter.Enabled = chkClientInvoice.Checked
        cmbPickSlipPrinter.Enabled = chkPickSlip.Checked
    End Sub

    Private Sub chkDocument_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkConsignment.CheckedChanged, chkClientInvoice.CheckedChanged, chkPickSlip.CheckedChanged
        SetPrinterEnabled()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
