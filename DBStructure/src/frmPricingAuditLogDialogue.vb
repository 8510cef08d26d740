''' <summary>
''' Shows one pricing audit log entry (set through PricingAuditLog) read-only: who changed the
''' pricing, when, from which PC, and the description of the change.
''' </summary>
Public Class frmPricingAuditLogDialogue
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    ''' <summary>
    ''' Displays one pricing audit log entry in read-only text boxes. Setting PricingAuditLog stores
    ''' the entry and fills the boxes at once. The constructor has already built those boxes, so the
    ''' property is set after the form is constructed. The connection passed to the constructor
    ''' provides date formatting and error reporting.
    ''' </summary>
    Private _typConnection As IConnectionVars
    ''' <summary>
    ''' An empty entry by default, so the getter returns an object even before the property is set.
    ''' </summary>
    Private _typPricingAuditLog As New cls_PricingAuditLog

    Friend WithEvents lblEffectiveDate As System.Windows.Forms.Label
    Friend WithEvents txtEffectiveDate As System.Windows.Forms.TextBox
    Friend WithEvents lblChangeDate As System.Windows.Forms.Label
    Friend WithEvents txtChangeDate As System.Windows.Forms.TextBox
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents lblSource As System.Windows.Forms.Label
    Friend WithEvents txtSource As System.Windows.Forms.TextBox
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents btnExit As System.Windows.Forms.Button

    Public Sub New(ByVal typConnection As IConnectionVars)
        MyBase.New()

        _typConnection = typConnection

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public Property PricingAuditLog() As cls_PricingAuditLog
        Get
            Return _typPricingAuditLog
        End Get
        Set(ByVal Value As cls_PricingAuditLog)
            _typPricingAuditLog = Value
            ' If the value is Nothing, reading its members throws, and the error handler reports
            ' it.
            ShowPricingAuditLog()
        End Set
    End Property

    Private Sub ShowPricingAuditLog()
        Try
            With _typPricingAuditLog
                ' Date.MinValue means no date, so it shows as blank rather than as a formatted
                ' minimum date.
                txtEffectiveDate.Text = If(.EffectiveDate = Date.MinValue, "", _typConnection.mlpProcessor.FormatDate(.EffectiveDate))
                txtChangeDate.Text = If(.ChangeDate = Date.MinValue, "", _typConnection.mlpProcessor.FormatDate(.ChangeDate, "DATE_AndTime"))
                txtUser.Text = ._UserName
                ' Trim drops the joining space when either part is empty.
                txtSource.Text = Trim(.SourcePCName & " " & .SourceIPAddress)
                txtDescription.Text = .Description
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblEffectiveDate = New System.Windows.Forms.Label()
        Me.txtEffectiveDate = New System.Windows.Forms.TextBox()
        Me.lblChangeDate = New System.Windows.Forms.Label()
        Me.txtChangeDate = New System.Windows.Forms.TextBox()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.lblSource = New System.Windows.Forms.Label()
        Me.txtSource = New System.Windows.Forms.TextBox()
        Me.txtDescription = New System.Windows.Forms.TextBox()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblEffectiveDate
        '
        Me.lblEffectiveDate.Location = New System.Drawing.Point(12, 12)
        Me.lblEffectiveDate.Name = "lblEffectiveDate"
        Me.lblEffectiveDate.Size = New System.Drawing.Size(100, 20)
        Me.lblEffectiveDate.Text = "Effective Date"
        '
        'txtEffectiveDate
        '
        Me.txtEffectiveDate.Location = New System.Drawing.Point(115, 12)
        Me.txtEffectiveDate.Name = "txtEffectiveDate"
        Me.txtEffectiveDate.ReadOnly = True
        Me.txtEffectiveDate.Size = New System.Drawing.Size(150, 20)
        Me.txtEffectiveDate.TabIndex = 0
        '
        'lblChangeDate
        '
        Me.lblChangeDate.Location = New System.Drawing.Point(12, 38)
        Me.lblChangeDate.Name = "lblChangeDate"
        Me.lblChangeDate.Size = New System.Drawing.Size(100, 20)
        Me.lblChangeDate.Text = "Changed On"
        '
        'txtChangeDate
        '
        Me.txtChangeDate.Location = New System.Drawing.Point(115, 38)
        Me.txtChangeDate.Name = "txtChangeDate"
        Me.txtChangeDate.ReadOnly = True
        Me.txtChangeDate.Size = New System.Drawing.Size(150, 20)
        Me.txtChangeDate.TabIndex = 1
        '
        'lblUser
        '
        Me.lblUser.Location = New System.Drawing.Point(12, 64)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(100, 20)
        Me.lblUser.Text = "Changed By"
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(115, 64)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.ReadOnly = True
        Me.txtUser.Size = New System.Drawing.Size(250, 20)
        Me.txtUser.TabIndex = 2
        '
        'lblSource
        '
        Me.lblSource.Location = New System.Drawing.Point(12, 90)
        Me.lblSource.Name = "lblSource"
        Me.lblSource.Size = New System.Drawing.Size(100, 20)
        Me.lblSource.Text = "Source"
        '
        'txtSource
        '
        Me.txtSource.Location = New System.Drawing.Point(115, 90)
        Me.txtSource.Name = "txtSource"
        Me.txtSource.ReadOnly = True
        Me.txtSource.Size = New System.Drawing.Size(250, 20)
        Me.txtSource.TabIndex = 3
        '
        'txtDescription
        '
        Me.txtDescription.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDescription.Location = New System.Drawing.Point(12, 118)
        Me.txtDescription.Multiline = True
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.ReadOnly = True
        Me.txtDescription.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtDescription.Size = New System.Drawing.Size(460, 200)
        Me.txtDescription.TabIndex = 4
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnExit.Location = New System.Drawing.Point(400, 326)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 5
        Me.btnExit.Text = "E&xit"
        '
        'frmPricingAuditLogDialogue
        '
        Me.CancelButton = Me.btnExit
        Me.ClientSize = New System.Drawing.Size(484, 361)
        Me.Controls.Add(Me.lblEffectiveDate)
        Me.Controls.Add(Me.txtEffectiveDate)
        Me.Controls.Add(Me.lblChangeDate)
        Me.Controls.Add(Me.txtChangeDate)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.lblSource)
        Me.Controls.Add(Me.txtSource)
        Me.Controls.Add(Me.txtDescription)
        Me.Controls.Add(Me.btnExit)
        Me.Name = "frmPricingAuditLogDialogue"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Pricing Audit Log"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
