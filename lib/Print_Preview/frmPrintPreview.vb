''' <summary>
''' The preview PrintPreview.PrintPreview shows: the pages one under another, as they print, with
''' Print (the print dialog, then the printer) and Export to PDF; the status line tells where the
''' export was written. It draws the pages itself, so it needs no installed printer.
''' </summary>
Friend Class frmPrintPreview
    Inherits Form

    ''' <summary>
    ''' Pages are drawn at screen resolution, so an A4 page here is CInt(210 / 25.4 * 96) = 794 by
    ''' CInt(297 / 25.4 * 96) = 1123 pixels.
    ''' </summary>
    Private Const iScreenDPI As Integer = 96

    Private ReadOnly _prvPreview As PrintPreview
    Private ReadOnly _sPages() As String
    Private ReadOnly _dicImages As IDictionary
    Private ReadOnly _typOptions As PrintingOptions

    Friend WithEvents tlsPreview As New ToolStrip
    Friend WithEvents btnPrint As New ToolStripButton("&Print...") With {.Name = "btnPrint"}
    Friend WithEvents btnExport As New ToolStripButton("&Export to PDF") With {.Name = "btnExport"}
    Friend WithEvents btnClose As New ToolStripButton("&Close") With {.Name = "btnClose"}
    Friend pnlPages As New Panel With {.Name = "pnlPages", .Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = SystemColors.ControlDark}
    Friend stsPreview As New StatusStrip With {.Name = "stsPreview"}
    Friend lblStatus As New ToolStripStatusLabel With {.Name = "lblStatus"}

    Friend Sub New(ByVal prvPreview As PrintPreview, ByVal sPages() As String, ByVal dicImages As IDictionary, ByVal typOptions As PrintingOptions)
        _prvPreview = prvPreview
        _sPages = sPages
        _dicImages = dicImages
        _typOptions = typOptions
        Me.Name = "frmPrintPreview"
        ' The export file name given in the options doubles as the title, and btnExport_Click
        ' hands this title to ExportPDF as the name base.
        Me.Text = If(typOptions IsNot Nothing AndAlso typOptions.ExportOptions.Filename <> "", typOptions.ExportOptions.Filename, "Print Preview")
        Me.WindowState = FormWindowState.Maximized
        Me.Size = New Size(900, 700)
        tlsPreview.Name = "tlsPreview"
        tlsPreview.Items.AddRange({btnPrint, btnExport, btnClose})
        stsPreview.Items.Add(lblStatus)
        ' Each page sits 10 pixels below the previous one's bottom edge, so the panel scrolls
        ' through them in order.
        Dim iTop As Integer = 10
        For Each sPage As String In sPages
            ' RenderPage makes a bitmap for this form alone; Dispose releases it.
            Dim picPage As New PictureBox With {.Image = _prvPreview.RenderPage(sPage, dicImages, iScreenDPI), .SizeMode = PictureBoxSizeMode.AutoSize, .Location = New Point(10, iTop), .BorderStyle = BorderStyle.FixedSingle}
            pnlPages.Controls.Add(picPage)
            iTop = picPage.Bottom + 10
        Next
        lblStatus.Text = "Pages: " & sPages.Length
        ' The Fill panel is added first so that the later-added tool strip and status strip dock
        ' to their edges first and the panel takes only the space left.
        Me.Controls.Add(pnlPages)
        Me.Controls.Add(tlsPreview)
        Me.Controls.Add(stsPreview)
    End Sub

    Private Sub btnPrint_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPrint.Click
        ' True makes the print dialog come first; cancelling it prints nothing.
        _prvPreview.PrintToPrinter(_sPages, Me, _dicImages, True)
    End Sub

    Private Sub btnExport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExport.Click
        ' ExportPDF returns "" when the user cancelled or writing failed, which leaves the page
        ' count in the status line.
        Dim sFile As String = _prvPreview.ExportPDF(_sPages, _dicImages, _typOptions, Me.Text, Me)
        If sFile <> "" Then lblStatus.Text = "Exported to " & sFile
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Every control in pnlPages is one of the page PictureBoxes added in the constructor.
            For Each picPage As PictureBox In pnlPages.Controls
                If picPage.Image IsNot Nothing Then picPage.Image.Dispose()
            Next
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
