''' <summary>
''' The list BrowseParameter shows: the rows of one parameter list, filtered as the user types a
''' code or description; OK, Enter or a double click chooses the current row.
''' </summary>
Friend Class frmBrowseParameter
    Inherits Form

    ''' <summary>
    ''' The caller's own view: the grid binds to it and ApplyFilter sets its RowFilter, so whatever
    ''' filter was last typed is still on the view when the form closes.
    ''' </summary>
    Private ReadOnly _dtvParams As DataView
    Private ReadOnly txtSearch As New TextBox With {.Dock = DockStyle.Top}
    Private ReadOnly grdParams As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
                                                          .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
                                                          .AutoGenerateColumns = False, .RowHeadersVisible = False}
    Private ReadOnly btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Right}
    Private ReadOnly btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right}

    Public Sub New(ByVal sParam As String, ByVal dtvParams As DataView, ByVal sSearchKey As String)
        _dtvParams = dtvParams
        Me.Text = sParam
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Size = New Size(480, 400)
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel

        grdParams.Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "Code", .HeaderText = "Code", .Width = 120})
        grdParams.Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "Description", .HeaderText = "Description", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        grdParams.DataSource = _dtvParams

        Dim pnlButtons As New Panel With {.Dock = DockStyle.Bottom, .Height = 30}
        pnlButtons.Controls.Add(btnOK)
        pnlButtons.Controls.Add(btnCancel)
        ' The Fill grid is added before the Top search box and the Bottom panel because WinForms
        ' lays out docked controls from the last added, so the grid takes only the space the other
        ' two leave.
        Me.Controls.Add(grdParams)
        Me.Controls.Add(txtSearch)
        Me.Controls.Add(pnlButtons)

        AddHandler txtSearch.TextChanged, Sub() ApplyFilter()
        AddHandler grdParams.CellDoubleClick, Sub(sender, e)
                                                  ' RowIndex is -1 for a header double click, which
                                                  ' must not close the dialog.
                                                  If e.RowIndex >= 0 Then Me.DialogResult = DialogResult.OK
                                              End Sub
        ' The TextChanged handler is already attached, so a non-empty key filters here; an empty
        ' key raises no TextChanged, so the explicit call below is what clears any RowFilter the
        ' view arrived with.
        txtSearch.Text = If(sSearchKey, "")
        ApplyFilter()
    End Sub

    Private Sub ApplyFilter()
        ' Quotes are doubled for the filter's string literal, and [, * and % are bracketed so LIKE
        ' matches them literally; "50%" becomes "50[%]".
        Dim sKey As String = txtSearch.Text.Replace("'", "''").Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]")
        ' A prefix match on either column: "AB" gives "Code LIKE 'AB*' OR Description LIKE 'AB*'";
        ' an empty key removes the filter.
        _dtvParams.RowFilter = If(sKey = "", "", "Code LIKE '" & sKey & "*' OR Description LIKE '" & sKey & "*'")
    End Sub

    ''' <summary>The row chosen, or Nothing when the list is empty.</summary>
    Public ReadOnly Property SelectedRow As DataRowView
        Get
            ' CurrentRow is Nothing when the filter leaves no rows.
            If grdParams.CurrentRow Is Nothing Then Return Nothing
            Return TryCast(grdParams.CurrentRow.DataBoundItem, DataRowView)
        End Get
    End Property

End Class
