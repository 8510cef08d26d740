' Stand-in for DevExpress on plain Windows Forms: DevExpress.XtraTab (XtraTabControl over a TabControl), only the members the project calls.
Imports DevExpress.Utils

Namespace DevExpress.XtraTab

    Friend Class TabPageChangedEventArgs
        Inherits EventArgs
        Public Sub New(ByVal prev As XtraTabPage, ByVal page As XtraTabPage)
            PrevPage = prev : Me.Page = page
        End Sub
        Friend ReadOnly Property PrevPage As XtraTabPage
        Public ReadOnly Property Page As XtraTabPage
    End Class
    Friend Delegate Sub TabPageChangedEventHandler(ByVal sender As Object, ByVal e As TabPageChangedEventArgs)

    ''' <summary>Tab pages; SelectedTabPage and SelectedPageChanged as the callers use them.</summary>
    Public Class XtraTabControl
        Inherits TabControl
        Implements ISupportInitialize
        Private _prev As XtraTabPage
        Friend Event SelectedPageChanged As TabPageChangedEventHandler

        Public Shadows ReadOnly Property Appearance As New AppearanceObject
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
        Public Property BorderStyle As DevExpress.XtraEditors.Controls.BorderStyles
        Public Property Images As Object

        Public Property SelectedTabPage As XtraTabPage
            Get
                Return TryCast(SelectedTab, XtraTabPage)
            End Get
            Set(value As XtraTabPage)
                SelectedTab = value
            End Set
        End Property

        Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
            MyBase.OnSelectedIndexChanged(e)
            SyncSelection()
        End Sub

        ''' <summary>Raises SelectedPageChanged when the selected page is not the one last reported.</summary>
        Friend Sub SyncSelection()
            Dim cur = SelectedTabPage
            If cur Is _prev Then Exit Sub
            Dim prev = _prev
            _prev = cur
            RaiseEvent SelectedPageChanged(Me, New TabPageChangedEventArgs(prev, cur))
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            _prev = SelectedTabPage
        End Sub
    End Class

    Public Class TabPageAppearance
        Public ReadOnly Property Header As New AppearanceObject
    End Class

    ''' <summary>A tab page of an XtraTabControl.</summary>
    Public Class XtraTabPage
        Inherits TabPage

        Public Sub New()
        End Sub
        Public Sub New(ByVal sText As String)
            MyBase.New(sText)
        End Sub

        Public ReadOnly Property Appearance As New TabPageAppearance
        Public ReadOnly Property ImageOptions As New ImageOptions
        Public Property Tooltip As String

        Public ReadOnly Property TabControl As XtraTabControl
            Get
                Return TryCast(Parent, XtraTabControl)
            End Get
        End Property
    End Class

End Namespace
