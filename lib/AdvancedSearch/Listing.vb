' A derived form sets QueryObject, CentralHandler and PrintObject, then calls Initialise, which
' hands the grid its query object and database under the form's Name and then calls ListData.
' ListData writes SearchConditions and the two search fields into the grid's SQL variables and
' reloads the grid. It then narrows the loaded rows with a DataView RowFilter built from the
' condition tabs and the search box. Outside listing mode, Select, double-click or Enter call
' SelectRow, which copies the current row's first two columns into ID and Code and ends with OK.
' Errors go to CentralHandler when it is set and are thrown otherwise.
Imports LANTAVIA_DX_Controls
Imports LANTAVIAGrid

''' <summary>
''' The base listing form. The derived form names the grid configuration (its Name), sets
''' QueryObject, CentralHandler and PrintObject and calls Initialise; the grid then shows the
''' configured query, filtered by the QueryObject's condition and the search conditions typed
''' above it. In listbox mode the user picks a row (Select, double-click or Enter) and the form
''' closes with OK, holding the row's ID (first column) and Code (second column).
''' </summary>
Public Class Listing
    Inherits LANTAVIA_DX_Form

    Public WithEvents pnButtons As LANTAVIA_DX_Panel
    Public WithEvents btnSelect As LANTAVIA_DX_Button
    Public WithEvents btnExport As LANTAVIA_DX_Button
    Public WithEvents btnReport As LANTAVIA_DX_Button
    Public WithEvents btnExit As LANTAVIA_DX_Button
    Public WithEvents btnLegendAtBottom As XtraDBGridLegendButton
    Public WithEvents GBoxSearch As LANTAVIA_DX_Groupbox
    Public WithEvents txtSearch As LANTAVIA_DX_Textbox
    Public WithEvents btnAdvSearch As LANTAVIA_DX_Button
    Public WithEvents btnClrAdvSearch As LANTAVIA_DX_Button
    Public WithEvents lstCondition As LANTAVIA_DX_Tab
    Public WithEvents btnLegend As XtraDBGridLegendButton
    Public WithEvents dgListing As XtraDBGrid
    Public WithEvents gdvListing As XtraDBGridView

    ''' <summary>
    ''' A new listing starts in listbox mode, so Select, double-click and Enter pick a row until
    ''' Mode is set to LISTING.
    ''' </summary>
    Private _eMode As LANTAVIA.Enums.enumFormOpeningMode = LANTAVIA.Enums.enumFormOpeningMode.LISTBOX

    Public Property QueryObject As iQueryGeneration
    Public Property CentralHandler As CentralHandlerLibrary.IHandler
    ''' <summary>Prints the listing's grid from the Report button (a clsPrintingClass, or the screen's own print object).</summary>
    Public Property PrintObject As LANTAVIA.Interfaces.iPrintInterface
    ''' <summary>The ID (first column) of the row picked.</summary>
    Public Property ID As Long
    ''' <summary>The code (second column) of the row picked.</summary>
    Public Property Code As String = ""
    ''' <summary>When True the search conditions must equal a column's whole value, not part of it.</summary>
    Public Property ExactMatch As Boolean
    ''' <summary>True once ListData has filled the grid.</summary>
    Public Property HasListed As Boolean
    ''' <summary>
    ''' Values a lookup box hands on for the grid's query: each goes in place of the marker
    ''' %NAME% (a key without the percent signs gets them); True and False become 1 and 0.
    ''' SearchField1Value and SearchField2Value fill %SearchField1% and %SearchField2%.
    ''' </summary>
    Public Property SearchConditions As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public Property SearchField1Value As String = ""
    Public Property SearchField2Value As String = ""

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>Listbox: pick one row. Listing: browse the rows.</summary>
    Public Overridable Property Mode As LANTAVIA.Enums.enumFormOpeningMode
        Get
            Return _eMode
        End Get
        Set(ByVal Value As LANTAVIA.Enums.enumFormOpeningMode)
            _eMode = Value
            ' Only the Select button follows Mode here; double-click and Enter check _eMode each
            ' time they fire.
            btnSelect.Visible = (Value <> LANTAVIA.Enums.enumFormOpeningMode.LISTING)
        End Set
    End Property

    ''' <summary>Reads the grid configuration named by the form's Name and lists the rows.</summary>
    Public Overridable Sub Initialise()
        Try
            ' The handler is held as Object so DatabaseObject is read by late binding from
            ' whatever handler was given. With no handler, the grid gets Nothing for the database.
            Dim oHandler As Object = CentralHandler
            dgListing.QueryObject = QueryObject
            dgListing.InitialiseGrid(Me.Name, If(oHandler Is Nothing, Nothing, oHandler.DatabaseObject), CentralHandler)
            ListData()
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    ''' <summary>Runs the grid's query and keeps the rows that contain every search condition.</summary>
    Public Overridable Sub ListData()
        Try
            dgListing.QueryObject = QueryObject
            For Each kvpCondition As KeyValuePair(Of String, Object) In SearchConditions
                ' A key that already starts with a percent sign is taken as marked, so "Status"
                ' and "%Status%" both fill %Status%. A value of Nothing becomes an empty string,
                ' and True becomes "1".
                Dim sMarker As String = If(kvpCondition.Key.StartsWith("%"), kvpCondition.Key, "%" & kvpCondition.Key & "%")
                Dim oValue As Object = kvpCondition.Value
                If TypeOf oValue Is Boolean Then oValue = If(CBool(oValue), 1, 0)
                dgListing.SQLVariables(sMarker) = If(oValue Is Nothing, "", oValue.ToString)
            Next
            ' An empty search field leaves the grid's earlier value for that marker in place
            ' rather than clearing it.
            If SearchField1Value <> "" Then dgListing.SQLVariables("%SearchField1%") = SearchField1Value
            If SearchField2Value <> "" Then dgListing.SQLVariables("%SearchField2%") = SearchField2Value
            dgListing.RefreshData(False)
            Dim dtvRows As DataView = TryCast(dgListing.DataSource, DataView)
            ' Without a DataView there is nothing to filter, and HasListed stays as it was.
            If dtvRows Is Nothing Then Exit Sub
            HasListed = True

            Dim lstConditions As New List(Of String)
            For Each tpgCondition As DevExpress.XtraTab.XtraTabPage In lstCondition.TabPages
                lstConditions.Add(tpgCondition.Text)
            Next
            If txtSearch.Text.Trim <> "" Then lstConditions.Add(txtSearch.Text.Trim)

            Dim lstFilter As New List(Of String)
            For Each sCondition As String In lstConditions
                ' This escapes the text for a RowFilter LIKE: quotes are doubled, and [, * and %
                ' are bracketed so they match themselves. For example, 50% becomes 50[%] and is
                ' matched as *50[%]*.
                Dim sValue As String = sCondition.Replace("'", "''").Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]")
                Dim lstAny As New List(Of String)
                For Each dclColumn As DataColumn In dtvRows.Table.Columns
                    If ExactMatch Then
                        ' Exact matching compares each column's text with the whole condition, so
                        ' only the quotes need doubling. A ] in a column name is escaped as \].
                        lstAny.Add("CONVERT([" & dclColumn.ColumnName.Replace("]", "\]") & "], 'System.String') = '" & sCondition.Replace("'", "''") & "'")
                    Else
                        lstAny.Add("CONVERT([" & dclColumn.ColumnName.Replace("]", "\]") & "], 'System.String') LIKE '*" & sValue & "*'")
                    End If
                Next
                ' Every condition must match, and each one must appear in at least one column. For
                ' example, conditions ab and cd give (A LIKE '*ab*' OR B LIKE '*ab*') AND (A LIKE
                ' '*cd*' OR B LIKE '*cd*'). With no conditions the filter is empty and every
                ' loaded row shows.
                If lstAny.Count > 0 Then lstFilter.Add("(" & String.Join(" OR ", lstAny) & ")")
            Next
            dtvRows.RowFilter = String.Join(" AND ", lstFilter)
            dgListing.RefreshDataSource()
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    ''' <summary>Lists the rows again after a criterion that the QueryObject's condition reads has changed.</summary>
    Public Overridable Sub CriteriaChanged()
        ' Reruns the whole listing, including the search conditions and the condition tabs.
        ListData()
    End Sub

    ''' <summary>Takes the current row's ID and code and closes the form with OK.</summary>
    Public Overridable Sub SelectRow()
        Try
            ' With no current row, ID, Code and DialogResult are left unchanged.
            If dgListing.CurrentRowIndex < 0 Then Exit Sub
            Dim dtvRows As DataView = TryCast(dgListing.DataSource, DataView)
            If dtvRows Is Nothing OrElse dtvRows.Table.Columns.Count = 0 Then Exit Sub
            ' Val reads the leading number of the first column's text, so "12abc" gives 12 and a
            ' non-numeric value gives 0.
            ID = CLng(Val(dgListing.Item(dgListing.CurrentRowIndex, 0).ToString))
            Code = If(dtvRows.Table.Columns.Count > 1, dgListing.Item(dgListing.CurrentRowIndex, 1).ToString, "")
            Me.DialogResult = DialogResult.OK
            ' A modal form closes once DialogResult is set; a modeless one has to be closed here.
            If Not Me.Modal Then Me.Close()
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    Private Sub btnSelect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSelect.Click
        SelectRow()
    End Sub

    Private Sub dgListing_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles dgListing.DoubleClick
        If _eMode <> LANTAVIA.Enums.enumFormOpeningMode.LISTING Then SelectRow()
    End Sub

    Private Sub dgListing_ProcessGridKey(ByVal sender As Object, ByVal e As KeyEventArgs) Handles dgListing.ProcessGridKey
        If e.KeyCode = Keys.Enter AndAlso _eMode <> LANTAVIA.Enums.enumFormOpeningMode.LISTING Then
            ' Marked as handled so the grid does not act on the Enter key as well.
            e.Handled = True
            SelectRow()
        End If
    End Sub

    Private Sub txtSearch_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtSearch.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
            ListData()
        End If
    End Sub

    Private Sub btnAdvSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAdvSearch.Click
        If txtSearch.Text.Trim = "" Then Exit Sub
        ' Each added condition becomes a tab page whose text ListData reads back; blank text is
        ' ignored.
        lstCondition.TabPages.Add(txtSearch.Text.Trim)
        txtSearch.Text = ""
        ListData()
    End Sub

    Private Sub btnClrAdvSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClrAdvSearch.Click
        ' Clears both the saved conditions and the typed text before listing again, so every
        ' loaded row shows.
        lstCondition.TabPages.Clear()
        txtSearch.Text = ""
        ListData()
    End Sub

    Private Sub btnExport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExport.Click
        Try
            Using dlgSave As New SaveFileDialog
                dlgSave.Filter = "CSV files (*.csv)|*.csv"
                ' The suggested file name is the form's caption with .csv appended.
                dlgSave.FileName = Me.Text & ".csv"
                If dlgSave.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                gdvListing.ExportToCsv(dlgSave.FileName)
            End Using
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    Private Sub btnReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnReport.Click
        Try
            ' Without a PrintObject the button does nothing. The handler is passed only when it is
            ' a CentralHandlerLibrary.Handler; otherwise Nothing is passed.
            If PrintObject IsNot Nothing Then PrintObject.Print(Me, dgListing, LANTAVIA.Enums.enumPaperLayoutType.PORTRAIT, TryCast(CentralHandler, CentralHandlerLibrary.Handler), Me.Text, Nothing)
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExit.Click
        Me.DialogResult = DialogResult.Cancel
        If Not Me.Modal Then Me.Close()
    End Sub

    Private Sub ReportError(ByVal ex As Exception)
        If CentralHandler IsNot Nothing Then
            ' GetCurrentMethod here names ReportError itself, not the method where the exception
            ' arose.
            CentralHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Else
            ' With no handler set, the exception goes back to whatever called the method or event
            ' handler that failed.
            Throw ex
        End If
    End Sub

    Private Sub InitializeComponent()
        Me.pnButtons = New LANTAVIA_DX_Panel
        Me.btnSelect = New LANTAVIA_DX_Button
        Me.btnExport = New LANTAVIA_DX_Button
        Me.btnReport = New LANTAVIA_DX_Button
        Me.btnExit = New LANTAVIA_DX_Button
        Me.btnLegendAtBottom = New XtraDBGridLegendButton
        Me.GBoxSearch = New LANTAVIA_DX_Groupbox
        Me.txtSearch = New LANTAVIA_DX_Textbox
        Me.btnAdvSearch = New LANTAVIA_DX_Button
        Me.btnClrAdvSearch = New LANTAVIA_DX_Button
        Me.lstCondition = New LANTAVIA_DX_Tab
        Me.btnLegend = New XtraDBGridLegendButton
        Me.dgListing = New XtraDBGrid
        Me.gdvListing = New XtraDBGridView
        Me.SuspendLayout()

        Me.dgListing.MainView = Me.gdvListing
        Me.gdvListing.GridControl = Me.dgListing
        Me.dgListing.ViewCollection.Add(Me.gdvListing)
        Me.dgListing.Name = "dgListing"
        Me.dgListing.Dock = DockStyle.Fill
        Me.dgListing.ReadOnly = True
        Me.dgListing.SelectFullRow = True
        Me.dgListing.TabIndex = 1
        Me.btnLegend.Grid = Me.dgListing
        Me.btnLegendAtBottom.Grid = Me.dgListing

        Me.GBoxSearch.Name = "GBoxSearch"
        Me.GBoxSearch.Text = "Search"
        Me.GBoxSearch.Dock = DockStyle.Top
        Me.GBoxSearch.Size = New Size(837, 99)
        Me.GBoxSearch.TabIndex = 0
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Location = New Point(184, 17)
        Me.txtSearch.Size = New Size(400, 20)
        Me.txtSearch.DisableMoveToNextField = True
        Me.txtSearch.TabIndex = 0
        Me.btnAdvSearch.Name = "btnAdvSearch"
        Me.btnAdvSearch.Text = "Add Condition"
        Me.btnAdvSearch.Location = New Point(595, 15)
        Me.btnAdvSearch.Size = New Size(110, 26)
        Me.btnAdvSearch.TabIndex = 1
        Me.btnClrAdvSearch.Name = "btnClrAdvSearch"
        Me.btnClrAdvSearch.Text = "Clear Conditions"
        Me.btnClrAdvSearch.Location = New Point(711, 15)
        Me.btnClrAdvSearch.Size = New Size(110, 26)
        Me.btnClrAdvSearch.TabIndex = 2
        Me.lstCondition.Name = "lstCondition"
        Me.lstCondition.Location = New Point(595, 43)
        Me.lstCondition.Size = New Size(226, 46)
        Me.lstCondition.TabIndex = 3
        Me.btnLegend.Name = "btnLegend"
        Me.btnLegend.Location = New Point(8, 17)
        Me.btnLegend.Size = New Size(23, 25)
        Me.btnLegend.TabIndex = 4
        Me.GBoxSearch.Controls.Add(Me.txtSearch)
        Me.GBoxSearch.Controls.Add(Me.btnAdvSearch)
        Me.GBoxSearch.Controls.Add(Me.btnClrAdvSearch)
        Me.GBoxSearch.Controls.Add(Me.lstCondition)
        Me.GBoxSearch.Controls.Add(Me.btnLegend)

        Me.pnButtons.Name = "pnButtons"
        Me.pnButtons.Dock = DockStyle.Bottom
        Me.pnButtons.Size = New Size(837, 43)
        Me.pnButtons.TabIndex = 2
        Me.btnSelect.Name = "btnSelect"
        Me.btnSelect.Text = "&Select"
        Me.btnSelect.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Me.btnSelect.Location = New Point(526, 9)
        Me.btnSelect.Size = New Size(72, 25)
        Me.btnSelect.TabIndex = 0
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Text = "E&xport"
        Me.btnExport.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Me.btnExport.Location = New Point(603, 9)
        Me.btnExport.Size = New Size(72, 25)
        Me.btnExport.TabIndex = 1
        Me.btnReport.Name = "btnReport"
        Me.btnReport.Text = "&Report"
        Me.btnReport.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Me.btnReport.Location = New Point(680, 9)
        Me.btnReport.Size = New Size(72, 25)
        Me.btnReport.TabIndex = 2
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Text = "E&xit"
        Me.btnExit.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Me.btnExit.Location = New Point(757, 9)
        Me.btnExit.Size = New Size(72, 25)
        Me.btnExit.TabIndex = 3
        Me.btnLegendAtBottom.Name = "btnLegendAtBottom"
        Me.btnLegendAtBottom.Location = New Point(8, 9)
        Me.btnLegendAtBottom.Size = New Size(23, 25)
        Me.btnLegendAtBottom.TabIndex = 4
        Me.pnButtons.Controls.Add(Me.btnSelect)
        Me.pnButtons.Controls.Add(Me.btnExport)
        Me.pnButtons.Controls.Add(Me.btnReport)
        Me.pnButtons.Controls.Add(Me.btnExit)
        Me.pnButtons.Controls.Add(Me.btnLegendAtBottom)

        Me.ClientSize = New Size(837, 492)
        Me.Controls.Add(Me.dgListing)
        Me.Controls.Add(Me.GBoxSearch)
        Me.Controls.Add(Me.pnButtons)
        Me.CancelButton = Me.btnExit
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Name = "Listing"
        Me.ResumeLayout(False)
    End Sub

End Class
