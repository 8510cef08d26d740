' Stand-in for DevExpress on plain Windows Forms: DevExpress.XtraGrid. GridControl shows its DataSource in a DataGridView;
' GridView holds the columns, options, focus and events and reads and writes the rows through the data source itself
' (row handle = index in the bound list, in the order shown). Only the members the project calls are here.
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid

Namespace DevExpress.XtraGrid

    Public Enum ColumnGroupInterval
        [Default] = 0
        Value = 1
        [Date] = 2
        DateMonth = 3
        DateYear = 4
        DateRange = 5
        Alphabetical = 6
        DisplayText = 7
        DateQuarter = 8
        DateWeek = 9
    End Enum

    Public Enum FormatConditionEnum
        None = 0
        Equal = 1
        NotEqual = 2
        Between = 3
        NotBetween = 4
        Less = 5
        Greater = 6
        GreaterOrEqual = 7
        LessOrEqual = 8
        Expression = 9
    End Enum

    ''' <summary>A DataGridView that tells its owner about the keys it processes.</summary>
    Friend Class InnerGrid
        Inherits DataGridView
        Friend Owner As GridControl
        Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
            If Owner IsNot Nothing AndAlso Owner.RaiseProcessGridKey(keyData) Then Return True
            If EnterMovesToNextColumn(keyData) Then Return ProcessTabKey(Keys.Tab)
            Return MyBase.ProcessDialogKey(keyData)
        End Function
        Protected Overrides Function ProcessDataGridViewKey(e As KeyEventArgs) As Boolean
            If Owner IsNot Nothing AndAlso Owner.RaiseProcessGridKey(e.KeyData) Then Return True
            If EnterMovesToNextColumn(e.KeyData) Then Return ProcessTabKey(Keys.Tab)
            Return MyBase.ProcessDataGridViewKey(e)
        End Function
        ''' <summary>
        ''' Going to another row of a view sorted by its data source, from a row with a typed value (ColumnView's
        ''' Grid_CellValidating holds it as the row's pending edit): that row takes its sorted place first, and the row
        ''' gone to is found again among the rows as they then stand.
        ''' </summary>
        Protected Overrides Function SetCurrentCellAddressCore(columnIndex As Integer, rowIndex As Integer, setAnchorCellAddress As Boolean, validateCurrentCell As Boolean, throughMouseClick As Boolean) As Boolean
            _iMoving += 1
            Try
                Return MoveToCell(columnIndex, rowIndex, setAnchorCellAddress, validateCurrentCell, throughMouseClick)
            Finally
                _iMoving -= 1
            End Try
        End Function
        Private _iMoving As Integer
        ''' <summary>True while the grid goes to another cell.</summary>
        Friend ReadOnly Property Moving As Boolean
            Get
                Return _iMoving > 0
            End Get
        End Property
        Private Function MoveToCell(columnIndex As Integer, rowIndex As Integer, setAnchorCellAddress As Boolean, validateCurrentCell As Boolean, throughMouseClick As Boolean) As Boolean
            Dim dtvRows = TryCast(Owner?.GetList(), DataView)
            If dtvRows IsNot Nothing AndAlso dtvRows.Sort <> "" AndAlso CurrentCell IsNot Nothing AndAlso rowIndex >= 0 AndAlso rowIndex < dtvRows.Count AndAlso
               CurrentCell.RowIndex >= 0 AndAlso CurrentCell.RowIndex < dtvRows.Count AndAlso rowIndex <> CurrentCell.RowIndex Then
                Dim drvLeft = dtvRows(CurrentCell.RowIndex), drwTarget = dtvRows(rowIndex).Row
                If Not EndEdit() Then Return False
                If drvLeft.IsEdit Then
                    drvLeft.EndEdit()
                    rowIndex = Enumerable.Range(0, dtvRows.Count).First(Function(i) dtvRows(i).Row Is drwTarget)
                    ' The caller selects the cell at the index it asked for: the cell gone to is selected once it is done.
                    BeginInvoke(New Action(Sub()
                                               ClearSelection()
                                               If CurrentCell IsNot Nothing Then CurrentCell.Selected = True
                                           End Sub))
                End If
            End If
            Return MyBase.SetCurrentCellAddressCore(columnIndex, rowIndex, setAnchorCellAddress, validateCurrentCell, throughMouseClick)
        End Function
        ''' <summary>With OptionsNavigation.EnterMoveNextColumn, Enter goes to the next cell as Tab does.</summary>
        Private Function EnterMovesToNextColumn(ByVal keyData As Keys) As Boolean
            Dim gv = TryCast(Owner?.MainView, DevExpress.XtraGrid.Views.Grid.GridView)
            Return gv IsNot Nothing AndAlso gv.OptionsNavigation.EnterMoveNextColumn AndAlso (keyData And Keys.KeyCode) = Keys.Enter AndAlso (keyData And Keys.Modifiers) = Keys.None
        End Function
    End Class

    ''' <summary>The grid: a DataGridView showing DataSource through its MainView.</summary>
    Public Class GridControl
        Inherits UserControl
        Implements ISupportInitialize

        Friend Const InvalidRowHandle As Integer = Integer.MinValue
        Friend Const NewItemRowHandle As Integer = Integer.MinValue + 1

        Friend ReadOnly Grid As New InnerGrid
        Private _dataSource As Object
        Private _dataMember As String = ""
        Private _mainView As BaseView
        Private ReadOnly _views As New ViewRepositoryCollection(Me)
        Private ReadOnly _repository As New RepositoryItemCollection
        Private _init As Integer

        Public Event ProcessGridKey As KeyEventHandler
        Public Event DataSourceChanged As EventHandler

        Public Sub New()
            Grid.Owner = Me
            Grid.Dock = DockStyle.Fill
            Grid.BorderStyle = BorderStyle.FixedSingle
            Grid.AutoGenerateColumns = False
            Grid.AllowUserToAddRows = False
            Grid.AllowUserToDeleteRows = False
            Grid.AllowUserToResizeRows = False
            Grid.RowHeadersWidth = 24
            Grid.EditMode = DataGridViewEditMode.EditOnEnter
            Grid.BackgroundColor = SystemColors.Window
            Grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(200, 220, 245)
            Grid.DefaultCellStyle.SelectionForeColor = SystemColors.ControlText
            Controls.Add(Grid)
            AddHandler Grid.KeyDown, Sub(s, e) OnKeyDown(e)
            AddHandler Grid.KeyUp, Sub(s, e) OnKeyUp(e)
            AddHandler Grid.KeyPress, Sub(s, e) OnKeyPress(e)
            AddHandler Grid.Click, Sub(s, e) OnClick(e)
            AddHandler Grid.DoubleClick, Sub(s, e) OnDoubleClick(e)
            AddHandler Grid.MouseDown, Sub(s, e) OnMouseDown(e)
            AddHandler Grid.MouseUp, Sub(s, e) OnMouseUp(e)
            AddHandler Grid.MouseMove, Sub(s, e) OnMouseMove(e)
            AddHandler Grid.MouseClick, Sub(s, e) OnMouseClick(e)
            AddHandler Grid.MouseDoubleClick, Sub(s, e) OnMouseDoubleClick(e)
            AddHandler Grid.DataError, Sub(s, e) e.ThrowException = False
            Dim v As New GridView()
            MainView = v
        End Sub

        Friend Function RaiseProcessGridKey(ByVal keyData As Keys) As Boolean
            Dim e As New KeyEventArgs(keyData)
            RaiseEvent ProcessGridKey(Me, e)
            Return e.Handled
        End Function

        Public Overridable Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(value As Object)
                _dataSource = value
                BindGrid()
                RaiseEvent DataSourceChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property DataMember As String
            Get
                Return _dataMember
            End Get
            Set(value As String)
                _dataMember = If(value, "")
                BindGrid()
            End Set
        End Property

        Public Property MainView As BaseView
            Get
                Return _mainView
            End Get
            Set(value As BaseView)
                If value Is _mainView Then Exit Property
                If _mainView IsNot Nothing Then _mainView.Detach()
                _mainView = value
                If value IsNot Nothing Then
                    If Not _views.Contains(value) Then _views.Add(value)
                    value.Attach(Me)
                End If
                BindGrid()
            End Set
        End Property

        Public ReadOnly Property DefaultView As BaseView
            Get
                Return _mainView
            End Get
        End Property
        Public ReadOnly Property ViewCollection As ViewRepositoryCollection
            Get
                Return _views
            End Get
        End Property
        Public ReadOnly Property Views As ViewRepositoryCollection
            Get
                Return _views
            End Get
        End Property
        Public ReadOnly Property RepositoryItems As RepositoryItemCollection
            Get
                Return _repository
            End Get
        End Property
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel

        ''' <summary>The rows of the data source as the grid lists them.</summary>
        Friend Function GetList() As IList
            Dim ds = _dataSource
            If TypeOf ds Is DataSet Then
                Dim dst = CType(ds, DataSet)
                If _dataMember <> "" AndAlso dst.Tables.Contains(_dataMember) Then
                    ds = dst.Tables(_dataMember)
                ElseIf dst.Tables.Count > 0 Then
                    ds = dst.Tables(0)
                Else
                    Return Nothing
                End If
            End If
            If TypeOf ds Is DataTable Then Return CType(ds, DataTable).DefaultView
            If TypeOf ds Is IList Then Return CType(ds, IList)
            If TypeOf ds Is IListSource Then Return CType(ds, IListSource).GetList()
            If TypeOf ds Is IEnumerable AndAlso Not TypeOf ds Is String Then Return CType(ds, IEnumerable).Cast(Of Object)().ToList()
            Return Nothing
        End Function

        Private Sub BindGrid()
            If _init > 0 Then Exit Sub
            Dim lst = GetList()
            ' The view raises its focus events once the rows are bound, not from inside the DataGridView's binding.
            Dim cv = TryCast(_mainView, ColumnView)
            If cv IsNot Nothing Then cv._syncing += 1
            Try
                If TypeOf _dataSource Is DataSet AndAlso lst IsNot Nothing Then
                    Grid.DataSource = lst
                ElseIf TypeOf _dataSource Is IEnumerable AndAlso Not TypeOf _dataSource Is IList AndAlso Not TypeOf _dataSource Is IListSource Then
                    Grid.DataSource = lst
                Else
                    Grid.DataSource = _dataSource
                End If
            Catch ex As Exception
                Grid.DataSource = Nothing
            Finally
                If cv IsNot Nothing Then cv._syncing -= 1
            End Try
            ' Mono's CurrencyManager opens an edit of the first row as it binds: no one is editing it yet.
            If Grid.DataSource IsNot Nothing Then CType(Grid.BindingContext(Grid.DataSource, Grid.DataMember), CurrencyManager).EndCurrentEdit()
            If _mainView IsNot Nothing Then _mainView.OnDataSourceChanged()
        End Sub

        Public Sub RefreshDataSource()
            If _mainView IsNot Nothing Then _mainView.RefreshData()
        End Sub

        Public Sub ForceInitialize()
            If _init > 0 Then _init = 0 : BindGrid()
        End Sub

        Public Sub BeginUpdate()
            Grid.SuspendLayout()
        End Sub
        Public Sub EndUpdate()
            Grid.ResumeLayout()
            Grid.Invalidate()
        End Sub

        Protected Overrides Sub OnContextMenuStripChanged(e As EventArgs)
            MyBase.OnContextMenuStripChanged(e)
            Grid.ContextMenuStrip = ContextMenuStrip
        End Sub

        Protected Overrides Sub OnGotFocus(e As EventArgs)
            MyBase.OnGotFocus(e)
            Grid.Focus()
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, whereas DevExpress's GridControl.Print sends the grid's
        ''' contents to the printer.
        ''' </summary>
        Public Sub Print()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            _init += 1
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            _init = Math.Max(0, _init - 1)
            If _init = 0 Then BindGrid()
        End Sub
    End Class

    Public Class ViewRepositoryCollection
        Inherits ObjectModel.Collection(Of BaseView)
        Private ReadOnly _owner As GridControl
        Public Sub New(ByVal owner As GridControl)
            _owner = owner
        End Sub
        Public Sub AddRange(ByVal views As BaseView())
            For Each v In views
                If Not Contains(v) Then Add(v)
            Next
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As BaseView)
            MyBase.InsertItem(index, item)
            If item.GridControl Is Nothing Then item.GridControl = _owner
        End Sub
    End Class

    ''' <summary>A colour rule: rows or cells whose value meets Condition (or Expression) get Appearance.</summary>
    Public Class StyleFormatCondition
        Private ReadOnly _appearance As New AppearanceObject
        Public Sub New()
        End Sub
        Public Sub New(ByVal eCondition As FormatConditionEnum)
            Condition = eCondition
        End Sub
        Public Sub New(ByVal eCondition As FormatConditionEnum, ByVal oColumn As GridColumn, ByVal oTag As Object, ByVal oValue1 As Object)
            Condition = eCondition : Column = oColumn : Tag = oTag : Value1 = oValue1
        End Sub
        Public Sub New(ByVal eCondition As FormatConditionEnum, ByVal oColumn As GridColumn, ByVal oTag As Object, ByVal oValue1 As Object, ByVal oValue2 As Object, ByVal bApplyToRow As Boolean)
            Condition = eCondition : Column = oColumn : Tag = oTag : Value1 = oValue1 : Value2 = oValue2 : ApplyToRow = bApplyToRow
        End Sub
        Public Sub New(ByVal eCondition As FormatConditionEnum, ByVal oTag As Object, ByVal appearanceDefault As AppearanceObject, ByVal oValue1 As Object, ByVal oValue2 As Object, ByVal oColumn As GridColumn, ByVal bApplyToRow As Boolean)
            Condition = eCondition : Tag = oTag : _appearance.Assign(appearanceDefault) : Value1 = oValue1 : Value2 = oValue2 : Column = oColumn : ApplyToRow = bApplyToRow
        End Sub
        Public Property Condition As FormatConditionEnum
        Public Property Column As GridColumn
        Public Property Tag As Object
        Public Property Value1 As Object
        Public Property Value2 As Object
        Public Property ApplyToRow As Boolean
        Public Property Enabled As Boolean = True
        Public Property Expression As String = ""
        Public ReadOnly Property Appearance As AppearanceObject
            Get
                Return _appearance
            End Get
        End Property

        ''' <summary>True when the row (and its value in Column) meets the rule.</summary>
        Friend Function Matches(ByVal view As ColumnView, ByVal iRow As Integer) As Boolean
            If Not Enabled Then Return False
            If Condition = FormatConditionEnum.Expression Then Return view.EvaluateExpression(Expression, iRow)
            If Column Is Nothing Then Return False
            Dim v = view.GetRowCellValue(iRow, Column)
            Select Case Condition
                Case FormatConditionEnum.Equal : Return Compare(v, Value1) = 0
                Case FormatConditionEnum.NotEqual : Return Compare(v, Value1) <> 0
                Case FormatConditionEnum.Less : Return Compare(v, Value1) < 0
                Case FormatConditionEnum.Greater : Return Compare(v, Value1) > 0
                Case FormatConditionEnum.LessOrEqual : Return Compare(v, Value1) <= 0
                Case FormatConditionEnum.GreaterOrEqual : Return Compare(v, Value1) >= 0
                Case FormatConditionEnum.Between : Return Compare(v, Value1) >= 0 AndAlso Compare(v, Value2) <= 0
                Case FormatConditionEnum.NotBetween : Return Compare(v, Value1) < 0 OrElse Compare(v, Value2) > 0
                Case Else : Return False
            End Select
        End Function

        Private Shared Function Compare(ByVal a As Object, ByVal b As Object) As Integer
            If a Is Nothing OrElse IsDBNull(a) Then Return If(b Is Nothing OrElse IsDBNull(b), 0, -1)
            If b Is Nothing OrElse IsDBNull(b) Then Return 1
            If IsNumeric(a) AndAlso IsNumeric(b) AndAlso Not TypeOf a Is String Then Return CDec(a).CompareTo(CDec(b))
            If TypeOf a Is Boolean OrElse TypeOf b Is Boolean Then
                Try
                    Return CBool(a).CompareTo(CBool(b))
                Catch
                End Try
            End If
            If TypeOf a Is DateTime AndAlso IsDate(b) Then Return CDate(a).CompareTo(CDate(b))
            Return String.Compare(Convert.ToString(a), Convert.ToString(b), StringComparison.CurrentCulture)
        End Function
    End Class

    Public Class StyleFormatConditionCollection
        Inherits ObjectModel.Collection(Of StyleFormatCondition)
        Friend Event CollectionChanged As EventHandler
        Public Sub AddRange(ByVal items As StyleFormatCondition())
            For Each i In items
                Add(i)
            Next
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As StyleFormatCondition)
            MyBase.InsertItem(index, item) : RaiseEvent CollectionChanged(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index) : RaiseEvent CollectionChanged(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems() : RaiseEvent CollectionChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class GridSummaryItem
        Public Sub New()
        End Sub
        Public Sub New(ByVal eType As DevExpress.Data.SummaryItemType, ByVal sFieldName As String, ByVal sDisplayFormat As String)
            SummaryType = eType : FieldName = sFieldName : DisplayFormat = sDisplayFormat
        End Sub
        Public Property SummaryType As DevExpress.Data.SummaryItemType = DevExpress.Data.SummaryItemType.None
        Public Property FieldName As String = ""
        Public Property DisplayFormat As String = ""
        Public Property Tag As Object
    End Class

    Public Class GridGroupSummaryItem
        Inherits GridSummaryItem
        Public Sub New()
        End Sub
        Public Sub New(ByVal eType As DevExpress.Data.SummaryItemType, ByVal sFieldName As String, ByVal oShowInColumn As GridColumn, ByVal sDisplayFormat As String)
            MyBase.New(eType, sFieldName, sDisplayFormat)
            ShowInGroupColumnFooter = oShowInColumn
        End Sub
        Public Property ShowInGroupColumnFooter As GridColumn
        Public Property ShowInGroupColumnFooterName As String = ""
    End Class

    Public Class GridColumnSummaryItem
        Inherits GridSummaryItem
        Public Sub New()
        End Sub
        Public Sub New(ByVal eType As DevExpress.Data.SummaryItemType)
            SummaryType = eType
        End Sub
        Public Sub New(ByVal eType As DevExpress.Data.SummaryItemType, ByVal sFieldName As String, ByVal sDisplayFormat As String)
            MyBase.New(eType, sFieldName, sDisplayFormat)
        End Sub
    End Class

    Public Class GridGroupSummaryItemCollection
        Inherits ObjectModel.Collection(Of GridSummaryItem)
        Public Sub AddRange(ByVal items As GridSummaryItem())
            For Each i In items
                Add(i)
            Next
        End Sub
        Public Overloads Function Add(ByVal eType As DevExpress.Data.SummaryItemType, ByVal sFieldName As String) As GridGroupSummaryItem
            Dim i As New GridGroupSummaryItem(eType, sFieldName, Nothing, "")
            Add(i)
            Return i
        End Function
        Public Overloads Function Add(ByVal eType As DevExpress.Data.SummaryItemType, ByVal sFieldName As String, ByVal sDisplayFormat As String) As GridSummaryItem
            Dim i As New GridColumnSummaryItem(eType, sFieldName, sDisplayFormat)
            Add(i)
            Return i
        End Function
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Columns

    Public Enum FixedStyle
        None = 0
        Left = 1
        Right = 2
    End Enum

    Public Class OptionsColumn
        Friend Owner As GridColumn
        Private _allowEdit As Boolean = True, _readOnly As Boolean, _allowFocus As Boolean = True
        Public Property AllowEdit As Boolean
            Get
                Return _allowEdit
            End Get
            Set(value As Boolean)
                _allowEdit = value : Owner?.ReadOnlyChanged()
            End Set
        End Property
        Public Property [ReadOnly] As Boolean
            Get
                Return _readOnly
            End Get
            Set(value As Boolean)
                _readOnly = value : Owner?.ReadOnlyChanged()
            End Set
        End Property
        Friend Property AllowFocus As Boolean
            Get
                Return _allowFocus
            End Get
            Set(value As Boolean)
                _allowFocus = value : Owner?.Changed()
            End Set
        End Property
        Public Property AllowSort As DefaultBoolean = DefaultBoolean.Default
        Public Property AllowGroup As DefaultBoolean = DefaultBoolean.Default
        Public Property FixedWidth As Boolean
        Public Property ShowCaption As Boolean = True
        Public Property ShowInCustomizationForm As Boolean = True
        Public Property TabStop As Boolean = True
        ''' <summary>False keeps the column out of exported output.</summary>
        Public Property Printable As Boolean = True
    End Class

    ''' <summary>A column of a grid view: FieldName in the data source, Caption, width, visibility, editor and format.</summary>
    Public Class GridColumn
        Inherits Component
        Private _fieldName As String = ""
        Private _caption As String = ""
        Private _visible As Boolean
        Private _visibleIndex As Integer = -1
        Private _width As Integer = 75
        Private _columnEdit As RepositoryItem
        Private ReadOnly _options As New OptionsColumn
        Private ReadOnly _displayFormat As New FormatInfo
        Private _sortOrder As DevExpress.Data.ColumnSortOrder
        Friend View As ColumnView

        Public Sub New()
            _options.Owner = Me
            AddHandler AppearanceCell.Changed, Sub() Changed()
            AddHandler AppearanceHeader.Changed, Sub() Changed()
        End Sub

        Friend Sub Changed()
            If View IsNot Nothing Then View.ColumnsChanged()
        End Sub
        ''' <summary>A column made read-only or editable keeps the grid's rows and current cell: screens change it as the focus moves.</summary>
        Friend Sub ReadOnlyChanged()
            If View IsNot Nothing Then View.ColumnReadOnlyChanged(Me)
        End Sub

        Public Property Name As String = ""
        Public Property Tag As Object
        Public Property ToolTip As String = ""
        Public Property MinWidth As Integer = 20
        Public Property MaxWidth As Integer
        Public Property GroupIndex As Integer = -1
        Public Property GroupInterval As DevExpress.XtraGrid.ColumnGroupInterval
        Public Property Fixed As FixedStyle
        Public Property ImageOptions As New ImageOptions
        Public ReadOnly Property AppearanceCell As New AppearanceObject
        Public ReadOnly Property AppearanceHeader As New AppearanceObject
        Public ReadOnly Property Summary As New GridGroupSummaryItemCollection

        Public Property FieldName As String
            Get
                Return _fieldName
            End Get
            Set(value As String)
                _fieldName = If(value, "") : Changed()
            End Set
        End Property
        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = If(value, "") : Changed()
            End Set
        End Property
        Friend ReadOnly Property GetCaption As String
            Get
                Return If(_caption <> "", _caption, _fieldName)
            End Get
        End Property
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                If _visible = value Then Exit Property
                _visible = value
                If value AndAlso _visibleIndex < 0 Then
                    _visibleIndex = If(View IsNot Nothing, View.Columns.Where(Function(c) c.Visible AndAlso c IsNot Me).Select(Function(c) c.VisibleIndex + 1).DefaultIfEmpty(0).Max(), 0)
                ElseIf Not value Then
                    _visibleIndex = -1
                End If
                Changed()
            End Set
        End Property
        Public Property VisibleIndex As Integer
            Get
                Return _visibleIndex
            End Get
            Set(value As Integer)
                _visibleIndex = value
                _visible = value >= 0
                Changed()
            End Set
        End Property
        Public Property Width As Integer
            Get
                Return _width
            End Get
            Set(value As Integer)
                _width = value : Changed()
            End Set
        End Property
        Public Property ColumnEdit As RepositoryItem
            Get
                Return _columnEdit
            End Get
            Set(value As RepositoryItem)
                _columnEdit = value : Changed()
            End Set
        End Property
        Public ReadOnly Property OptionsColumn As OptionsColumn
            Get
                Return _options
            End Get
        End Property
        Public ReadOnly Property DisplayFormat As FormatInfo
            Get
                Return _displayFormat
            End Get
        End Property
        Public Property SortOrder As DevExpress.Data.ColumnSortOrder
            Get
                Return _sortOrder
            End Get
            Set(value As DevExpress.Data.ColumnSortOrder)
                _sortOrder = value
                If View IsNot Nothing Then View.ApplySort()
            End Set
        End Property
        ''' <summary>The column's place in the view's Columns; setting it moves the column there.</summary>
        Public Property AbsoluteIndex As Integer
            Get
                Return If(View IsNot Nothing, View.Columns.IndexOf(Me), -1)
            End Get
            Set(value As Integer)
                If View Is Nothing Then Exit Property
                View.Columns.MoveTo(Me, value)
            End Set
        End Property
        Public ReadOnly Property ColumnType As Type
            Get
                Return If(View IsNot Nothing, View.GetColumnType(Me), GetType(Object))
            End Get
        End Property
        Public ReadOnly Property [ReadOnly] As Boolean
            Get
                Return _options.ReadOnly OrElse Not _options.AllowEdit
            End Get
        End Property
        Public Sub BestFit()
            If View IsNot Nothing Then View.BestFitColumn(Me)
        End Sub
        ''' <summary>The width that shows the caption and every cell's text of this column.</summary>
        Public Function GetBestWidth() As Integer
            Dim fnt = If(AppearanceCell.Options.UseFont, AppearanceCell.Font, Control.DefaultFont)
            Dim iBest = TextRenderer.MeasureText(GetCaption, fnt).Width + 16
            If View IsNot Nothing Then
                For i = 0 To View.RowCount - 1
                    iBest = Math.Max(iBest, TextRenderer.MeasureText(View.GetRowCellDisplayText(i, Me), fnt).Width + 8)
                Next
            End If
            Return iBest
        End Function
        Public Overrides Function ToString() As String
            Return GetCaption
        End Function
    End Class

    Public Class GridColumnCollection
        Inherits ObjectModel.Collection(Of GridColumn)
        Private ReadOnly _view As ColumnView
        Public Sub New(ByVal view As ColumnView)
            _view = view
        End Sub
        Default Public Overloads ReadOnly Property Item(ByVal sFieldName As String) As GridColumn
            Get
                Return ColumnByFieldName(sFieldName)
            End Get
        End Property
        Public Function ColumnByFieldName(ByVal sFieldName As String) As GridColumn
            Return Me.FirstOrDefault(Function(c) String.Equals(c.FieldName, sFieldName, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Sub AddRange(ByVal cols As GridColumn())
            _view.BeginUpdate()
            For Each c In cols
                Add(c)
            Next
            _view.EndUpdate()
        End Sub
        Public Function AddField(ByVal sFieldName As String) As GridColumn
            Dim c As New GridColumn With {.FieldName = sFieldName, .Name = "col" & sFieldName}
            Add(c)
            Return c
        End Function
        Public Function AddVisible(ByVal sFieldName As String) As GridColumn
            Return AddVisible(sFieldName, sFieldName)
        End Function
        Public Function AddVisible(ByVal sFieldName As String, ByVal sCaption As String) As GridColumn
            Dim c As New GridColumn With {.FieldName = sFieldName, .Caption = sCaption, .Name = "col" & sFieldName}
            Add(c)
            c.Visible = True
            Return c
        End Function
        Friend Sub MoveTo(ByVal col As GridColumn, ByVal index As Integer)
            Dim i = IndexOf(col)
            If i < 0 Then Exit Sub
            index = Math.Max(0, Math.Min(index, Count - 1))
            If i = index Then Exit Sub
            Items.RemoveAt(i)
            Items.Insert(index, col)
            _view.ColumnsChanged()
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As GridColumn)
            item.View = _view
            MyBase.InsertItem(index, item)
            _view.ColumnsChanged()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).View = Nothing
            MyBase.RemoveItem(index)
            _view.ColumnsChanged()
        End Sub
        Protected Overrides Sub ClearItems()
            For Each c In Me
                c.View = Nothing
            Next
            MyBase.ClearItems()
            _view.ColumnsChanged()
        End Sub
    End Class

    Public Class GridColumnSortInfo
        Public Sub New(ByVal oColumn As GridColumn, ByVal eOrder As DevExpress.Data.ColumnSortOrder)
            Column = oColumn : SortOrder = eOrder
        End Sub
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property SortOrder As DevExpress.Data.ColumnSortOrder
    End Class

    Public Class GridColumnSortInfoCollection
        Inherits ObjectModel.Collection(Of GridColumnSortInfo)
        Private ReadOnly _view As ColumnView
        Public Sub New(ByVal view As ColumnView)
            _view = view
        End Sub
        Public Sub ClearAndAddRange(ByVal items As GridColumnSortInfo())
            ClearAndAddRange(items, 0)
        End Sub
        ''' <summary>
        ''' iGroupCount is ignored in this stub, so no column becomes grouped; in DevExpress the
        ''' first iGroupCount entries of items become the view's group columns and the rest only
        ''' sort.
        ''' </summary>
        Public Sub ClearAndAddRange(ByVal items As GridColumnSortInfo(), ByVal iGroupCount As Integer)
            MyBase.ClearItems()
            For Each i In items
                MyBase.InsertItem(Count, i)
            Next
            _view.ApplySortInfo()
        End Sub
        Public Overloads Sub Add(ByVal oColumn As GridColumn, ByVal eOrder As DevExpress.Data.ColumnSortOrder)
            MyBase.Add(New GridColumnSortInfo(oColumn, eOrder))
            _view.ApplySortInfo()
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            _view.ApplySortInfo()
        End Sub
    End Class

End Namespace
