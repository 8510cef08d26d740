''' <summary>A SimpleButton wearing the chosen theme, which can pulse to draw the user's eye.</summary>
Public Class LANTAVIA_DX_Button
    Inherits DevExpress.XtraEditors.SimpleButton

    Private _eTheme As enumTheme = enumTheme.Default
    ''' <summary>
    ''' Made on the first StartPulsing and disposed with the button; WithEvents hooks its Tick to
    ''' tmrPulse_Tick.
    ''' </summary>
    Private WithEvents _tmrPulse As Timer
    Private _clrPulseBase As Color
    Private _bPulseOn As Boolean

    Public Property Theme As enumTheme
        Get
            Return _eTheme
        End Get
        Set(ByVal Value As enumTheme)
            _eTheme = Value
            ApplyTheme(Me.LookAndFeel, Value)
        End Set
    End Property

    ''' <summary>Starts the button flashing until StopPulsing.</summary>
    Public Sub StartPulsing()
        If _tmrPulse Is Nothing Then _tmrPulse = New Timer With {.Interval = 500}
        ' A repeat call while pulsing is ignored, so the base colour is not recaptured as orange
        ' mid-pulse.
        If _tmrPulse.Enabled Then Exit Sub
        _clrPulseBase = Me.Appearance.BackColor
        _tmrPulse.Start()
    End Sub

    Public Sub StopPulsing()
        If _tmrPulse Is Nothing OrElse Not _tmrPulse.Enabled Then Exit Sub
        _tmrPulse.Stop()
        ' Resetting the phase makes the next pulse start on orange, and the colour taken at start
        ' is put back.
        _bPulseOn = False
        Me.Appearance.BackColor = _clrPulseBase
    End Sub

    Private Sub tmrPulse_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _tmrPulse.Tick
        ' Each 500 ms tick flips between orange and the base colour; UseBackColor makes the
        ' appearance colour the one drawn.
        _bPulseOn = Not _bPulseOn
        Me.Appearance.BackColor = If(_bPulseOn, Color.Orange, _clrPulseBase)
        Me.Appearance.Options.UseBackColor = True
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso _tmrPulse IsNot Nothing Then _tmrPulse.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
