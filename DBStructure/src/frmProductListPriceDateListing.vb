''' <summary>
''' Lists the effective dates of a product's price levels in one unit of measure, up to
''' EffectiveDate, latest first; the date picked is returned in EffectiveDate with DialogResult OK.
''' </summary>
Public Class frmProductListPriceDateListing
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    ''' <summary>
    ''' Supplied by the constructor, and used by the load, by date formatting and by error
    ''' reporting.
    ''' </summary>
    Private _typConnection As IConnectionVars

    ''' <summary>
    ''' Load reads ProductID, UOMID and EffectiveDate as query parameters, so they must be set
    ''' before the form is shown; EffectiveDate is the inclusive upper bound going in and the chosen
    ''' date coming out.
    ''' </summary>
    Public Property ProductID As Long
    Public Property UOMID As Long
    Public Property EffectiveDate As Date

    Friend WithEvents lstDates As System.Windows.Forms.ListBox
    Friend WithEvents pnlFooter As System.Windows.Forms.Panel
    Friend WithEvents btnSelect As System.Windows.Forms.Button
    Friend WithEvents btnExit As System.Windows.Forms.Button

    Public Sub New(ByVal typConnection As IConnectionVars)
        MyBase.New()

        _typConnection = typConnection

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub frmProductListPriceDateListing_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            lstDates.Items.Clear()
            Dim htParameters As New Hashtable From {{"@ProductID", ProductID}, {"@UOMID", UOMID}, {"@EffectiveDate", EffectiveDate}}
            Dim dtsDates As DataSet = _typConnection.dbcConnector.GetDataSet("SELECT DISTINCT [EffectiveDate] FROM [ProductPriceLevel] " &
                                                                             "WHERE [ProductID] = @ProductID AND [UOMID] = @UOMID AND [EffectiveDate] <= @EffectiveDate ORDER BY [EffectiveDate] DESC", "Table", htParameters)
            ' Only a query error stops the load; an empty result just leaves the list empty, and
            ' Select then does nothing.
            If _typConnection.dbcConnector.DatasetIsEmpty(dtsDates) = TrueFalseErrorType.ErrorEncountered Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Sub
            End If
            For Each drDate As DataRow In dtsDates.Tables(0).Rows
                ' Items are stored as Date values, not text; lstDates_Format renders them and
                ' btnSelect_Click reads them back with CDate.
                If Not IsDBNull(drDate("EffectiveDate")) Then lstDates.Items.Add(CDate(drDate("EffectiveDate")))
            Next
            ' Preselects the latest date, so pressing Enter (the AcceptButton) picks it at once.
            If lstDates.Items.Count > 0 Then lstDates.SelectedIndex = 0
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub lstDates_Format(ByVal sender As Object, ByVal e As System.Windows.Forms.ListControlConvertEventArgs) Handles lstDates.Format
        ' Changes only the displayed text; the stored item stays a Date.
        e.Value = _typConnection.mlpProcessor.FormatDate(CDate(e.ListItem))
    End Sub

    ''' <summary>
    ''' Double-clicking a date acts like pressing Select.
    ''' </summary>
    Private Sub btnSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelect.Click, lstDates.DoubleClick
        ' With nothing selected, the dialog stays open and EffectiveDate keeps the value passed
        ' in.
        If lstDates.SelectedItem Is Nothing Then Exit Sub
        EffectiveDate = CDate(lstDates.SelectedItem)
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        ' Cancelling leaves EffectiveDate as it was passed in.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lstDates = New System.Windows.Forms.ListBox()
        Me.pnlFooter = New System.Windows.Forms.Panel()
        Me.btnSelect = New System.Windows.Forms.Button()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.pnlFooter.SuspendLayout()
        Me.SuspendLayout()
        '
        'lstDates
        '
        Me.lstDates.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstDates.FormattingEnabled = True
        Me.lstDates.Name = "lstDates"
        Me.lstDates.TabIndex = 0
        '
        'pnlFooter
        '
        Me.pnlFooter.Controls.Add(Me.btnSelect)
        Me.pnlFooter.Controls.Add(Me.btnExit)
        Me.pnlFooter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlFooter.Name = "pnlFooter"
        Me.pnlFooter.Size = New System.Drawing.Size(244, 37)
        Me.pnlFooter.TabIndex = 1
        '
        'btnSelect
        '
        Me.btnSelect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSelect.Location = New System.Drawing.Point(87, 8)
        Me.btnSelect.Name = "btnSelect"
        Me.btnSelect.Size = New System.Drawing.Size(72, 24)
        Me.btnSelect.TabIndex = 0
        Me.btnSelect.Text = "&Select"
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Location = New System.Drawing.Point(165, 8)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 1
        Me.btnExit.Text = "E&xit"
        '
        'frmProductListPriceDateListing
        '
        Me.AcceptButton = Me.btnSelect
        Me.CancelButton = Me.btnExit
        Me.ClientSize = New System.Drawing.Size(244, 301)
        Me.Controls.Add(Me.lstDates)
        Me.Controls.Add(Me.pnlFooter)
        Me.Name = "frmProductListPriceDateListing"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "List Price Dates"
        Me.pnlFooter.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
