''' <summary>The grid view of an XtraDBGrid, with the settings the LANTAVIA screens give it.</summary>
Public Class XtraDBGridView
    Inherits DevExpress.XtraGrid.Views.Grid.GridView

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal grdGrid As DevExpress.XtraGrid.GridControl)
        MyBase.New(grdGrid)
    End Sub

    Public Property AllowDetailRowResizing As Boolean
    ''' <summary>When True the grid keeps the column widths of its configuration as they are.</summary>
    Public Property DontAutoResizeGridConfig As Boolean
    ''' <summary>An object that set the view up (kept for the screen that made it).</summary>
    Public Property GridInit As Object

    Private _bShowBackColourOnSelectedRows As Boolean

    ''' <summary>When True a selected row keeps its own back colour instead of the selection colour.</summary>
    Public Property ShowBackColourOnSelectedRows As Boolean
        Get
            Return _bShowBackColourOnSelectedRows
        End Get
        Set(ByVal Value As Boolean)
            _bShowBackColourOnSelectedRows = Value
            Me.OptionsSelection.EnableAppearanceFocusedRow = Not Value
        End Set
    End Property

End Class
