' Stand-in for DevExpress on plain Windows Forms: DevExpress.XtraTab (XtraTabControl over a TabControl), only the members the project calls.
Imports DevExpress.Utils

Namespace DevExpress.XtraTab

    ''' <summary>Tab pages; SelectedTabPage as the callers use it.</summary>
    Public Class XtraTabControl
        Inherits TabControl
        Implements ISupportInitialize

        Public Shadows ReadOnly Property Appearance As New AppearanceObject
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
        Public Property BorderStyle As DevExpress.XtraEditors.Controls.BorderStyles
        Public Property Images As Object

        ''' <summary>The size of the tab headings; the designer's (0, 0) leaves them sized to their captions.</summary>
        Public Shadows Property ItemSize As Size
            Get
                Return MyBase.ItemSize
            End Get
            Set(value As Size)
                If Not value.IsEmpty Then MyBase.ItemSize = value
            End Set
        End Property

        Public Property SelectedTabPage As XtraTabPage
            Get
                Return TryCast(SelectedTab, XtraTabPage)
            End Get
            Set(value As XtraTabPage)
                SelectedTab = value
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class TabPageAppearance
        Public ReadOnly Property Header As New AppearanceObject
    End Class

    ''' <summary>A tab page of an XtraTabControl.</summary>
    Public Class XtraTabPage
        Inherits TabPage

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
