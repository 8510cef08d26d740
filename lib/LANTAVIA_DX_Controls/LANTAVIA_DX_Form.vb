''' <summary>The base form of the LANTAVIA screens: an XtraForm wearing the chosen theme.</summary>
Public Class LANTAVIA_DX_Form
    Inherits DevExpress.XtraEditors.XtraForm

    Private _eTheme As enumTheme = enumTheme.Default

    Public Property Theme As enumTheme
        Get
            Return _eTheme
        End Get
        Set(ByVal Value As enumTheme)
            _eTheme = Value
            ApplyTheme(Me.LookAndFeel, Value)
        End Set
    End Property

    ''' <summary>
    ''' The screens' Refresh, which they override to reload their record. It stands beside
    ''' Control.Refresh, which only repaints: Mono calls that one on every Enabled change (each
    ''' dialog or message box shown disables and enables the open forms).
    ''' </summary>
    Public Overridable Shadows Sub Refresh()
        MyBase.Refresh()
    End Sub

End Class
