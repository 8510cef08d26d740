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

''' <summary>A check box column; NullValue is shown for rows without a value.</summary>
Public Class DataGridBoolColumn
    Inherits DataGridColumnStyle
    Public Property NullValue As Object = DBNull.Value
End Class

''' <summary>A check box column of a grid that selects whole rows.</summary>
Public Class DataGridBoolSelectFullRow
    Inherits DataGridBoolColumn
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

''' <summary>Declared by the price level screen beside its grids; it holds no settings of its own.</summary>
Public Class clsStringGrid
End Class
