''' <summary>
''' Asks what CustomerPricingPrinting.PrintPriceList prints: the customer, the date the prices are
''' taken at, the period shown on the report, the columns and a product report group. Print is
''' True when the user confirmed.
''' </summary>
Public Class frmCustomerPriceListPrinting
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    ''' <summary>
    ''' Its chlHandler serves both lookup textboxes and shows every message and error, so the
    ''' constructor needs a non-Nothing connection.
    ''' </summary>
    Private _typConnection As IConnectionVars
    ''' <summary>
    ''' Only a Print click that passes validation sets this True, so closing by Exit or the window's
    ''' close box leaves it False.
    ''' </summary>
    Private _bPrint As Boolean = False

    Friend WithEvents lblCustomer As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtCustomer As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseCustomer As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblEffectiveDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents dtpEffectiveDate As LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit
    Friend WithEvents lblFromDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents dtpFromDate As LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit
    Friend WithEvents lblToDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents dtpToDate As LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit
    Friend WithEvents lblReportGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtReportGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseReportGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents chkInclProductCodeColumn As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents chkInclUOMColumn As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents chkInclPriceColumn As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents btnPrint As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button

    Public Sub New(ByVal typConnection As IConnectionVars)
        MyBase.New()

        _typConnection = typConnection

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' These assignments must follow InitializeComponent, because that method creates the
        ' controls they touch.
        txtCustomer.CentralHandler = _typConnection.chlHandler
        txtCustomer.DetailsObject = New clsDebtor
        txtReportGroup.CentralHandler = _typConnection.chlHandler
        ' All three dates start at today with no time part, so an untouched form asks for a
        ' one-day period priced as of today.
        dtpEffectiveDate.DateTime = Now.Date
        dtpFromDate.DateTime = Now.Date
        dtpToDate.DateTime = Now.Date

    End Sub

    Public ReadOnly Property Print() As Boolean
        Get
            Return _bPrint
        End Get
    End Property

    ''' <summary>
    ''' This is 0 while no customer is chosen, and btnPrint_Click refuses to print in that case.
    ''' </summary>
    Public ReadOnly Property CustomerID() As Long
        Get
            Return txtCustomer.ID
        End Get
    End Property

    Public ReadOnly Property EffectiveDate() As Date
        Get
            ' Each read goes through gcmlFunction.GetCalendarDate, so the value reflects the
            ' control at the time the property is read.
            Return gcmlFunction.GetCalendarDate(dtpEffectiveDate)
        End Get
    End Property

    Public ReadOnly Property FromDate() As Date
        Get
            Return gcmlFunction.GetCalendarDate(dtpFromDate)
        End Get
    End Property

    Public ReadOnly Property ToDate() As Date
        Get
            Return gcmlFunction.GetCalendarDate(dtpToDate)
        End Get
    End Property

    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        Try
            ' The customer is the only required input; the report group and the order of the From
            ' and To dates are not checked.
            If txtCustomer.ID = 0 Then
                ' The label's text fills the message, so the warning names the field as it appears
                ' on screen.
                _typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, {lblCustomer.Text})
                txtCustomer.Focus()
                Exit Sub
            End If
            ' The flag is set before Close, so a caller that reads Print after the form closes
            ' sees True.
            _bPrint = True
            Me.Close()
        Catch ex As Exception
            ' Errors go to the central handler under this method's name and are not rethrown.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            ' The flag is reset explicitly, so Exit always reports that nothing should be printed.
            _bPrint = False
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblCustomer = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtCustomer = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnBrowseCustomer = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblEffectiveDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.dtpEffectiveDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit()
        Me.lblFromDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.dtpFromDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit()
        Me.lblToDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.dtpToDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit()
        Me.lblReportGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtReportGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnBrowseReportGroup = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.chkInclProductCodeColumn = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.chkInclUOMColumn = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.chkInclPriceColumn = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        Me.btnPrint = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.SuspendLayout()
        '
        'lblCustomer
        '
        Me.lblCustomer.Location = New System.Drawing.Point(12, 15)
        Me.lblCustomer.Name = "lblCustomer"
        Me.lblCustomer.Text = "Customer"
        '
        'txtCustomer
        '
        Me.txtCustomer.BrowseButton = Me.btnBrowseCustomer
        Me.txtCustomer.BrowseButtonExist = True
        Me.txtCustomer.Location = New System.Drawing.Point(110, 12)
        Me.txtCustomer.MenuName = "mnuDebtor_Listbox"
        Me.txtCustomer.Mode = LANTAVIA_DX_Controls.DisplayMode.Browse
        Me.txtCustomer.Name = "txtCustomer"
        Me.txtCustomer.ParamName = ""
        Me.txtCustomer.Size = New System.Drawing.Size(219, 20)
        Me.txtCustomer.TabIndex = 0
        '
        'btnBrowseCustomer
        '
        Me.btnBrowseCustomer.Location = New System.Drawing.Point(333, 11)
        Me.btnBrowseCustomer.Name = "btnBrowseCustomer"
        Me.btnBrowseCustomer.Size = New System.Drawing.Size(24, 22)
        Me.btnBrowseCustomer.TabIndex = 1
        Me.btnBrowseCustomer.Text = "..."
        '
        'lblEffectiveDate
        '
        Me.lblEffectiveDate.Location = New System.Drawing.Point(12, 43)
        Me.lblEffectiveDate.Name = "lblEffectiveDate"
        Me.lblEffectiveDate.Text = "Prices as at"
        '
        'dtpEffectiveDate
        '
        Me.dtpEffectiveDate.Location = New System.Drawing.Point(110, 40)
        Me.dtpEffectiveDate.Name = "dtpEffectiveDate"
        Me.dtpEffectiveDate.Size = New System.Drawing.Size(120, 20)
        Me.dtpEffectiveDate.TabIndex = 2
        '
        'lblFromDate
        '
        Me.lblFromDate.Location = New System.Drawing.Point(12, 71)
        Me.lblFromDate.Name = "lblFromDate"
        Me.lblFromDate.Text = "Period From"
        '
        'dtpFromDate
        '
        Me.dtpFromDate.Location = New System.Drawing.Point(110, 68)
        Me.dtpFromDate.Name = "dtpFromDate"
        Me.dtpFromDate.Size = New System.Drawing.Size(120, 20)
        Me.dtpFromDate.TabIndex = 3
        '
        'lblToDate
        '
        Me.lblToDate.Location = New System.Drawing.Point(240, 71)
        Me.lblToDate.Name = "lblToDate"
        Me.lblToDate.Text = "To"
        '
        'dtpToDate
        '
        Me.dtpToDate.Location = New System.Drawing.Point(265, 68)
        Me.dtpToDate.Name = "dtpToDate"
        Me.dtpToDate.Size = New System.Drawing.Size(120, 20)
        Me.dtpToDate.TabIndex = 4
        '
        'lblReportGroup
        '
        Me.lblReportGroup.Location = New System.Drawing.Point(12, 99)
        Me.lblReportGroup.Name = "lblReportGroup"
        Me.lblReportGroup.Text = "Report Group"
        '
        'txtReportGroup
        '
        Me.txtReportGroup.BrowseButton = Me.btnBrowseReportGroup
        Me.txtReportGroup.BrowseButtonExist = True
        Me.txtReportGroup.Location = New System.Drawing.Point(110, 96)
        Me.txtReportGroup.MenuName = ""
        Me.txtReportGroup.Mode = LANTAVIA_DX_Controls.DisplayMode.SelectMode
        Me.txtReportGroup.Name = "txtReportGroup"
        Me.txtReportGroup.ParamName = "PRODUCT_REPORTING_GROUP"
        Me.txtReportGroup.Size = New System.Drawing.Size(116, 20)
        Me.txtReportGroup.TabIndex = 5
        '
        'btnBrowseReportGroup
        '
        Me.btnBrowseReportGroup.Location = New System.Drawing.Point(230, 95)
        Me.btnBrowseReportGroup.Name = "btnBrowseReportGroup"
        Me.btnBrowseReportGroup.Size = New System.Drawing.Size(24, 22)
        Me.btnBrowseReportGroup.TabIndex = 6
        Me.btnBrowseReportGroup.Text = "..."
        '
        'chkInclProductCodeColumn
        '
        Me.chkInclProductCodeColumn.Checked = True
        Me.chkInclProductCodeColumn.Location = New System.Drawing.Point(110, 124)
        Me.chkInclProductCodeColumn.Name = "chkInclProductCodeColumn"
        Me.chkInclProductCodeColumn.Size = New System.Drawing.Size(220, 19)
        Me.chkInclProductCodeColumn.TabIndex = 7
        Me.chkInclProductCodeColumn.Text = "Include Product Code Column"
        '
        'chkInclUOMColumn
        '
        Me.chkInclUOMColumn.Checked = True
        Me.chkInclUOMColumn.Location = New System.Drawing.Point(110, 147)
        Me.chkInclUOMColumn.Name = "chkInclUOMColumn"
        Me.chkInclUOMColumn.Size = New System.Drawing.Size(220, 19)
        Me.chkInclUOMColumn.TabIndex = 8
        Me.chkInclUOMColumn.Text = "Include UOM Column"
        '
        'chkInclPriceColumn
        '
        Me.chkInclPriceColumn.Checked = True
        Me.chkInclPriceColumn.Location = New System.Drawing.Point(110, 170)
        Me.chkInclPriceColumn.Name = "chkInclPriceColumn"
        Me.chkInclPriceColumn.Size = New System.Drawing.Size(220, 19)
        Me.chkInclPriceColumn.TabIndex = 9
        Me.chkInclPriceColumn.Text = "Include Price Column"
        '
        'btnPrint
        '
        Me.btnPrint.Location = New System.Drawing.Point(232, 204)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(72, 24)
        Me.btnPrint.TabIndex = 10
        Me.btnPrint.Text = "&Print"
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(310, 204)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 11
        Me.btnExit.Text = "E&xit"
        '
        'frmCustomerPriceListPrinting
        '
        Me.ClientSize = New System.Drawing.Size(394, 240)
        Me.Controls.Add(Me.lblCustomer)
        Me.Controls.Add(Me.txtCustomer)
        Me.Controls.Add(Me.btnBrowseCustomer)
        Me.Controls.Add(Me.lblEffectiveDate)
        Me.Controls.Add(Me.dtpEffectiveDate)
        Me.Controls.Add(Me.lblFromDate)
        Me.Controls.Add(Me.dtpFromDate)
        Me.Controls.Add(Me.lblToDate)
        Me.Controls.Add(Me.dtpToDate)
        Me.Controls.Add(Me.lblReportGroup)
        Me.Controls.Add(Me.txtReportGroup)
        Me.Controls.Add(Me.btnBrowseReportGroup)
        Me.Controls.Add(Me.chkInclProductCodeColumn)
        Me.Controls.Add(Me.chkInclUOMColumn)
        Me.Controls.Add(Me.chkInclPriceColumn)
        Me.Controls.Add(Me.btnPrint)
        Me.Controls.Add(Me.btnExit)
        Me.Name = "frmCustomerPriceListPrinting"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Customer Price List"
        Me.ResumeLayout(False)

    End Sub

End Class
