''' <summary>A plain pick list of parameter rows (Code, Description) for a ParamName lookup.</summary>
Friend Class frmSelect
    Inherits Form

    Private ReadOnly _lvwRows As New ListView
    ''' <summary>
    ''' Items are added in the view's order, so a selected item's index is also the index of its row
    ''' here.
    ''' </summary>
    Private ReadOnly _dtvRows As DataView

    Public Property SelectedRow As DataRowView

    Public Sub New(ByVal sTitle As String, ByVal dtvRows As DataView)
        _dtvRows = dtvRows
        Me.Text = sTitle
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Size = New Size(420, 360)
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.ShowInTaskbar = False

        With _lvwRows
            .Dock = DockStyle.Fill
            .View = View.Details
            .FullRowSelect = True
            .MultiSelect = False
            .HideSelection = False
            .Columns.Add("Code", 120)
            .Columns.Add("Description", 260)
            For Each drvRow As DataRowView In dtvRows
                .Items.Add(New ListViewItem(New String() {drvRow("Code").ToString, drvRow("Description").ToString}))
            Next
            ' The first row is preselected, so Enter picks it straight away.
            If .Items.Count > 0 Then .Items(0).Selected = True
        End With
        AddHandler _lvwRows.DoubleClick, AddressOf Choose
        AddHandler _lvwRows.KeyDown, AddressOf lvwRows_KeyDown
        Me.Controls.Add(_lvwRows)
    End Sub

    Private Sub lvwRows_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            Choose(sender, e)
        ElseIf e.KeyCode = Keys.Escape Then
            ' Setting DialogResult closes the form when it is shown as a dialog.
            Me.DialogResult = DialogResult.Cancel
        End If
    End Sub

    Private Sub Choose(ByVal sender As Object, ByVal e As EventArgs)
        ' With nothing selected the form stays open.
        If _lvwRows.SelectedIndices.Count = 0 Then Exit Sub
        ' Maps the list position back to the DataView row that the caller reads after the dialog
        ' closes.
        SelectedRow = _dtvRows(_lvwRows.SelectedIndices(0))
        ' OK closes the dialog, and the caller then uses SelectedRow.
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
