''' <summary>
''' A borderless progress panel with a label beside the bar, placed inside a screen (it is not
''' top-level) while a long task runs.
''' </summary>
Public Class frmProgressBar
    Inherits Form

    Private ReadOnly _lblProgress As New Label
    Private ReadOnly _pbrProgress As New ProgressBar
    Private _eLabelAlignment As EnumLabelAlignment = EnumLabelAlignment.Left

    Public Sub New()
        ' Not top-level, so it can be added as a child control inside another form.
        Me.TopLevel = False
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ControlBox = False
        _lblProgress.TextAlign = ContentAlignment.MiddleLeft
        _lblProgress.Width = 60
        _pbrProgress.Dock = DockStyle.Fill
        Me.Controls.Add(_pbrProgress)
        ' The label is added after the fill-docked bar, so it is laid out first and keeps its
        ' edge. The bar then fills the remaining space.
        Me.Controls.Add(_lblProgress)
        ' Docks the label on the default left side.
        ArrangeLabel()
    End Sub

    Public Property LabelAlignment As EnumLabelAlignment
        Get
            Return _eLabelAlignment
        End Get
        Set(ByVal Value As EnumLabelAlignment)
            _eLabelAlignment = Value
            ArrangeLabel()
        End Set
    End Property

    Public Property LabelWidth As Integer
        Get
            Return _lblProgress.Width
        End Get
        Set(ByVal Value As Integer)
            _lblProgress.Width = Value
        End Set
    End Property

    Public Property ProgressBarMinimum As Integer
        Get
            Return _pbrProgress.Minimum
        End Get
        Set(ByVal Value As Integer)
            _pbrProgress.Minimum = Value
        End Set
    End Property

    Public Property ProgressBarMaximum As Integer
        Get
            Return _pbrProgress.Maximum
        End Get
        Set(ByVal Value As Integer)
            _pbrProgress.Maximum = Value
        End Set
    End Property

    ''' <summary>The bar's position, kept within its minimum and maximum; the label shows it in percent.</summary>
    Public Property ProgressBarValue As Integer
        Get
            Return _pbrProgress.Value
        End Get
        Set(ByVal Value As Integer)
            ' The value is clamped because the ProgressBar rejects values outside its minimum and
            ' maximum.
            _pbrProgress.Value = Math.Max(_pbrProgress.Minimum, Math.Min(_pbrProgress.Maximum, Value))
            Dim iRange As Integer = _pbrProgress.Maximum - _pbrProgress.Minimum
            ' The percent is measured from the minimum. With minimum 0, maximum 200 and value 50
            ' the label shows "25 %". A zero or negative range leaves the label empty instead of
            ' dividing by zero.
            _lblProgress.Text = If(iRange > 0, CStr(CInt(100 * (_pbrProgress.Value - _pbrProgress.Minimum) / iRange)) & " %", "")
            ' Both controls repaint at once instead of waiting for the next paint message.
            _lblProgress.Refresh()
            _pbrProgress.Refresh()
        End Set
    End Property

    Private Sub ArrangeLabel()
        ' Called again whenever LabelAlignment changes, so the label moves to the chosen side.
        _lblProgress.Dock = If(_eLabelAlignment = EnumLabelAlignment.Right, DockStyle.Right, DockStyle.Left)
    End Sub

End Class
