''' <summary>
''' Column and table styles in the manner of the Windows Forms DataGrid, which the screens build
''' in code; an XtraDBGrid lays out its view's columns from them.
''' </summary>
Public Class DataGridColumnStyle
    Public Property MappingName As String = ""
    Public Property HeaderText As String = ""
    Public Property Width As Integer = 75
    Public Property Alignment As HorizontalAlignment = HorizontalAlignment.Left
    Public Property NullText As String = ""
    Public Property [ReadOnly] As Boolean
End Class

''' <summary>A text column; Format is the display format of its values.</summary>
Public Class DataGridTextBoxColumn
    Inherits DataGridColumnStyle
    Public Property Format As String = ""
End Class

''' <summary>The text column the screens use.</summary>
Public Class DataGridTextColumn
    Inherits DataGridTextBoxColumn
End Class

''' <summary>A check box column of a grid that selects whole rows; NullValue is shown for rows without a value.</summary>
Public Class DataGridBoolSelectFullRow
    Inherits DataGridColumnStyle
    Public Property NullValue As Object = DBNull.Value
End Class

''' <summary>The column styles of one table shown in an XtraDBGrid.</summary>
Public Class clsXtraDBGridTableStyle
    Public Property MappingName As String = ""
    Public Property AllowSorting As Boolean = True
    Public Property RowHeadersVisible As Boolean = True
    Public ReadOnly Property GridColumnStyles As New List(Of DataGridColumnStyle)
    Public ReadOnly Property Grid As XtraDBGrid

    Public Sub New(ByVal grdGrid As XtraDBGrid)
        Grid = grdGrid
    End Sub
End Class

''' <summary>A cell of an XtraDBGrid: its data row and its column.</summary>
Public Class DataGridCell
    Public Property RowNumber As Integer
    Public Property ColumnNumber As Integer

    Public Sub New()
    End Sub

    Public Sub New(ByVal iRowNumber As Integer, ByVal iColumnNumber As Integer)
        RowNumber = iRowNumber
        ColumnNumber = iColumnNumber
    End Sub
End Class

''' <summary>A listing that filters its grid answers with the condition to add to the grid's query.</summary>
Public Interface iQueryGeneration
    Function Generate_Where() As String
End Interface

''' <summary>Where a grid's colour legend window opens.</summary>
Public Interface ILegendInfo
    Enum eLegendWindowStartupLocation
        CenterScreen = 0
        TopLeft = 1
    End Enum
End Interface

''' <summary>One line of a grid's colour legend: the colour, what it means, and the value it marks ("" when none).</summary>
Public Class LegendItem
    Public ReadOnly Property Colour As Color
    Public ReadOnly Property Description As String
    Public ReadOnly Property Value As String

    Public Sub New(ByVal clrColour As Color, ByVal sDescription As String, ByVal sValue As String)
        Colour = clrColour
        Description = If(sDescription, "")
        Value = If(sValue, "")
    End Sub
End Class

''' <summary>Declared by the price level screen beside its grids; it holds no settings of its own.</summary>
Public Class clsStringGrid
End Class

''' <summary>Set-up shared by the grid views of the screens.</summary>
Public Class clsGridInitialisation

    ''' <summary>
    ''' The view's columns follow their contents: fitted now and again whenever its rows are bound
    ''' anew. A view whose DontAutoResizeGridConfig is set keeps the widths of its configuration.
    ''' </summary>
    Public Shared Sub SetAutoResize(ByVal gdvView As DevExpress.XtraGrid.Views.Grid.GridView)
        If gdvView Is Nothing Then Exit Sub
        Dim xgvView As XtraDBGridView = TryCast(gdvView, XtraDBGridView)
        If xgvView IsNot Nothing AndAlso xgvView.DontAutoResizeGridConfig Then Exit Sub
        gdvView.OptionsView.ColumnAutoWidth = False
        gdvView.BestFitColumns()
        RemoveHandler gdvView.DataSourceChanged, AddressOf View_DataSourceChanged
        AddHandler gdvView.DataSourceChanged, AddressOf View_DataSourceChanged
    End Sub

    Private Shared Sub View_DataSourceChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim gdvView As DevExpress.XtraGrid.Views.Grid.GridView = TryCast(sender, DevExpress.XtraGrid.Views.Grid.GridView)
        If gdvView IsNot Nothing Then gdvView.BestFitColumns()
    End Sub

End Class
