' Stand-in for DevExpress on plain Windows Forms: DevExpress.XtraGrid.Views (BaseView, ColumnView, GridView, their options,
' event arguments and hit info). The view drives the DataGridView of its GridControl; only the members the project calls are here.
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo

Namespace DevExpress.XtraGrid.Views.Base

    Public Enum ShowFilterPanelMode
        [Default] = 0
        ShowAlways = 1
        Never = 2
    End Enum

    Public Class CellValueChangedEventArgs
        Inherits EventArgs
        Public Sub New(ByVal iRowHandle As Integer, ByVal oColumn As GridColumn, ByVal oValue As Object)
            RowHandle = iRowHandle : Column = oColumn : Value = oValue
        End Sub
        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property Value As Object
    End Class
    Public Delegate Sub CellValueChangedEventHandler(ByVal sender As Object, ByVal e As CellValueChangedEventArgs)

    Public Class FocusedRowChangedEventArgs
        Inherits EventArgs
        Public Sub New(ByVal iPrev As Integer, ByVal iFocused As Integer)
            PrevFocusedRowHandle = iPrev : FocusedRowHandle = iFocused
        End Sub
        Friend ReadOnly Property PrevFocusedRowHandle As Integer
        Public ReadOnly Property FocusedRowHandle As Integer
    End Class
    Public Delegate Sub FocusedRowChangedEventHandler(ByVal sender As Object, ByVal e As FocusedRowChangedEventArgs)

    Public Class FocusedColumnChangedEventArgs
        Inherits EventArgs
        Public Sub New(ByVal oPrev As GridColumn, ByVal oFocused As GridColumn)
            PrevFocusedColumn = oPrev : FocusedColumn = oFocused
        End Sub
        Friend ReadOnly Property PrevFocusedColumn As GridColumn
        Public ReadOnly Property FocusedColumn As GridColumn
    End Class
    Public Delegate Sub FocusedColumnChangedEventHandler(ByVal sender As Object, ByVal e As FocusedColumnChangedEventArgs)

    ''' <summary>The base of the grid views: the owning GridControl and a name.</summary>
    Public Class BaseView
        Inherits Component
        Implements ISupportInitialize
        Private _grid As GridControl
        Public Property Name As String = ""
        Public Property Tag As Object
        Public ReadOnly Property Appearance As New GridViewAppearances
        ''' <summary>
        ''' PaintAppearance is a separate, fresh object that nothing in this stub fills or reads for
        ''' drawing. In DevExpress it holds the appearances the view actually paints with.
        ''' </summary>
        Public ReadOnly Property PaintAppearance As New GridViewAppearances
        Public Event DataSourceChanged As EventHandler
        Public Event Click As EventHandler
        Public Event DoubleClick As EventHandler
        Public Event KeyDown As KeyEventHandler
        Public Event MouseDown As MouseEventHandler
        Public Event MouseMove As MouseEventHandler
        Public Event LostFocus As EventHandler

        Public Property GridControl As GridControl
            Get
                Return _grid
            End Get
            Set(value As GridControl)
                _grid = value
            End Set
        End Property

        Friend ReadOnly Property InnerGrid As DataGridView
            Get
                Return If(_grid IsNot Nothing AndAlso _grid.MainView Is Me, _grid.Grid, Nothing)
            End Get
        End Property

        Friend Overridable Sub Attach(ByVal grid As GridControl)
            _grid = grid
            Dim g = grid.Grid
            AddHandler g.Click, AddressOf Grid_Click
            AddHandler g.DoubleClick, AddressOf Grid_DoubleClick
            AddHandler g.KeyDown, AddressOf Grid_KeyDown
            AddHandler g.MouseDown, AddressOf Grid_MouseDown
            AddHandler g.MouseMove, AddressOf Grid_MouseMove
            AddHandler g.LostFocus, AddressOf Grid_LostFocus
        End Sub
        Friend Overridable Sub Detach()
            If _grid Is Nothing Then Exit Sub
            Dim g = _grid.Grid
            RemoveHandler g.Click, AddressOf Grid_Click
            RemoveHandler g.DoubleClick, AddressOf Grid_DoubleClick
            RemoveHandler g.KeyDown, AddressOf Grid_KeyDown
            RemoveHandler g.MouseDown, AddressOf Grid_MouseDown
            RemoveHandler g.MouseMove, AddressOf Grid_MouseMove
            RemoveHandler g.LostFocus, AddressOf Grid_LostFocus
        End Sub
        Private Sub Grid_Click(sender As Object, e As EventArgs)
            RaiseEvent Click(Me, e)
        End Sub
        Private Sub Grid_DoubleClick(sender As Object, e As EventArgs)
            RaiseEvent DoubleClick(Me, e)
        End Sub
        Private Sub Grid_KeyDown(sender As Object, e As KeyEventArgs)
            RaiseEvent KeyDown(Me, e)
        End Sub
        Private Sub Grid_MouseDown(sender As Object, e As MouseEventArgs)
            RaiseEvent MouseDown(Me, e)
        End Sub
        Private Sub Grid_MouseMove(sender As Object, e As MouseEventArgs)
            RaiseEvent MouseMove(Me, e)
        End Sub
        Private Sub Grid_LostFocus(sender As Object, e As EventArgs)
            RaiseEvent LostFocus(Me, e)
        End Sub

        Friend Overridable Sub OnDataSourceChanged()
            RaiseEvent DataSourceChanged(Me, EventArgs.Empty)
        End Sub

        Public Overridable Sub RefreshData()
            If InnerGrid IsNot Nothing Then InnerGrid.Refresh()
        End Sub
        Public Sub Focus()
            If _grid IsNot Nothing Then _grid.Focus()
        End Sub
        Public Sub Invalidate()
            If InnerGrid IsNot Nothing Then InnerGrid.Invalidate()
        End Sub
        Public Overridable Sub LayoutChanged()
        End Sub
        Public Overridable Sub BeginUpdate()
        End Sub
        Public Overridable Sub EndUpdate()
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            BeginUpdate()
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            EndUpdate()
        End Sub
    End Class

    Public Class ColumnViewOptionsBehavior
        Friend Owner As ColumnView
        Private _editable As Boolean = True, _readOnly As Boolean
        Public Property Editable As Boolean
            Get
                Return _editable
            End Get
            Set(value As Boolean)
                _editable = value : Owner?.ColumnsChanged()
            End Set
        End Property
        Public Property [ReadOnly] As Boolean
            Get
                Return _readOnly
            End Get
            Set(value As Boolean)
                _readOnly = value : Owner?.ColumnsChanged()
            End Set
        End Property
        ''' <summary>
        ''' FocusLeaveOnTab is only stored here. In DevExpress it lets Tab move focus out of the
        ''' grid; here tabbing follows the DataGridView's StandardTab, which GridView sets from
        ''' OptionsNavigation.UseTabKey.
        ''' </summary>
        Public Property FocusLeaveOnTab As Boolean
        Friend Property AutoPopulateColumns As Boolean = True
    End Class

    Public Class ColumnViewOptionsView
        Friend Owner As ColumnView
        ''' <summary>
        ''' This mode is stored but changes nothing on screen, because this stub has no filter
        ''' panel. In DevExpress it shows or hides that panel.
        ''' </summary>
        Public Property ShowFilterPanelMode As ShowFilterPanelMode
    End Class

    Public Class ColumnViewOptionsSelection
        Friend Owner As ColumnView
        Private _multi As Boolean
        Public Property MultiSelect As Boolean
            Get
                Return _multi
            End Get
            Set(value As Boolean)
                _multi = value : Owner?.ColumnsChanged()
            End Set
        End Property
        ''' <summary>
        ''' DevExpress uses EnableAppearanceFocusedCell to highlight the focused cell; this stub
        ''' never reads it.
        ''' </summary>
        Public Property EnableAppearanceFocusedCell As Boolean = True
        Public Property EnableAppearanceFocusedRow As Boolean = True
        Public Property MultiSelectMode As GridMultiSelectMode
    End Class

    ''' <summary>A view with columns over the rows of the data source.</summary>
    Public Class ColumnView
        Inherits BaseView
        Private ReadOnly _columns As GridColumnCollection
        Private ReadOnly _formatConditions As New StyleFormatConditionCollection
        Private ReadOnly _sortInfo As GridColumnSortInfoCollection
        Private _update As Integer
        Private _pendingColumns As Boolean
        Private _focusedRow As Integer = GridControl.InvalidRowHandle
        Private _focusedColumn As GridColumn
        Friend _syncing As Integer
        Private _lastAddedRow As Integer = GridControl.InvalidRowHandle
        Private _hookedList As IBindingList
        Private ReadOnly _expressionCache As New Dictionary(Of String, HashSet(Of Object))
        Friend ReadOnly _optionsBehavior As New ColumnViewOptionsBehavior
        Friend ReadOnly _optionsSelection As New ColumnViewOptionsSelection

        Public Event CellValueChanged As CellValueChangedEventHandler
        Public Event FocusedRowChanged As FocusedRowChangedEventHandler
        Public Event FocusedColumnChanged As FocusedColumnChangedEventHandler
        Public Event ShownEditor As EventHandler

        Public Sub New()
            _columns = New GridColumnCollection(Me)
            _sortInfo = New GridColumnSortInfoCollection(Me)
            _optionsBehavior.Owner = Me
            _optionsSelection.Owner = Me
            AddHandler _formatConditions.CollectionChanged, Sub() Invalidate()
        End Sub

        Public ReadOnly Property Columns As GridColumnCollection
            Get
                Return _columns
            End Get
        End Property
        Public ReadOnly Property FormatConditions As StyleFormatConditionCollection
            Get
                Return _formatConditions
            End Get
        End Property
        Public ReadOnly Property SortInfo As GridColumnSortInfoCollection
            Get
                Return _sortInfo
            End Get
        End Property
        Public ReadOnly Property OptionsBehavior As ColumnViewOptionsBehavior
            Get
                Return _optionsBehavior
            End Get
        End Property
        Public ReadOnly Property OptionsSelection As ColumnViewOptionsSelection
            Get
                Return _optionsSelection
            End Get
        End Property
        ''' <summary>
        ''' This flag is only stored, and the rows are never filtered in this stub. In DevExpress,
        ''' turning it off suspends the view's active filter.
        ''' </summary>
        Public Property ActiveFilterEnabled As Boolean = True
        Public ReadOnly Property VisibleColumns As List(Of GridColumn)
            Get
                Return _columns.Where(Function(c) c.Visible).OrderBy(Function(c) c.VisibleIndex).ToList()
            End Get
        End Property
        Public ReadOnly Property DataController As DataControllerInfo
            Get
                Return New DataControllerInfo(Me)
            End Get
        End Property

        Public Class DataControllerInfo
            Private ReadOnly _view As ColumnView
            Public Sub New(ByVal view As ColumnView)
                _view = view
            End Sub
            Public ReadOnly Property DataSource As Object
                Get
                    Return If(_view.GridControl IsNot Nothing, _view.GridControl.DataSource, Nothing)
                End Get
            End Property
        End Class

#Region "rows"
        Friend Function GetList() As IList
            If GridControl Is Nothing Then Return Nothing
            Return GridControl.GetList()
        End Function

        Public ReadOnly Property RowCount As Integer
            Get
                Dim lst = GetList()
                Return If(lst Is Nothing, 0, lst.Count)
            End Get
        End Property

        Private Function ResolveHandle(ByVal iRowHandle As Integer) As Integer
            If iRowHandle = GridControl.NewItemRowHandle Then Return _lastAddedRow
            Return iRowHandle
        End Function

        ''' <summary>The list item (a DataRowView for tables) at the row handle.</summary>
        Friend Function GetRow(ByVal iRowHandle As Integer) As Object
            iRowHandle = ResolveHandle(iRowHandle)
            Dim lst = GetList()
            If lst Is Nothing OrElse iRowHandle < 0 OrElse iRowHandle >= lst.Count Then Return Nothing
            Return lst(iRowHandle)
        End Function
        ''' <summary>
        ''' Row handles here are plain list positions, because sorting goes through DataView.Sort
        ''' and reorders the list itself. Both methods therefore return their argument when it is in
        ''' range (handle 3 gives index 3) and InvalidRowHandle otherwise. In DevExpress the visible
        ''' order and the data source order can differ after sorting or grouping.
        ''' </summary>
        Public Function GetDataSourceRowIndex(ByVal iRowHandle As Integer) As Integer
            iRowHandle = ResolveHandle(iRowHandle)
            Return If(iRowHandle >= 0 AndAlso iRowHandle < RowCount, iRowHandle, GridControl.InvalidRowHandle)
        End Function
        Public Function GetRowHandle(ByVal iDataSourceIndex As Integer) As Integer
            Return If(iDataSourceIndex >= 0 AndAlso iDataSourceIndex < RowCount, iDataSourceIndex, GridControl.InvalidRowHandle)
        End Function

        Friend Function GetColumnType(ByVal col As GridColumn) As Type
            Dim lst = GetList()
            If TypeOf lst Is DataView Then
                Dim t = CType(lst, DataView).Table
                If t.Columns.Contains(col.FieldName) Then Return t.Columns(col.FieldName).DataType
            ElseIf TypeOf lst Is ITypedList Then
                Dim pd = CType(lst, ITypedList).GetItemProperties(Nothing).Find(col.FieldName, True)
                If pd IsNot Nothing Then Return pd.PropertyType
            ElseIf lst IsNot Nothing AndAlso lst.Count > 0 AndAlso lst(0) IsNot Nothing Then
                Dim pd = TypeDescriptor.GetProperties(lst(0)).Find(col.FieldName, True)
                If pd IsNot Nothing Then Return pd.PropertyType
            End If
            Return GetType(Object)
        End Function

        Friend Function GetRowCellValue(ByVal iRowHandle As Integer, ByVal sFieldName As String) As Object
            Dim oRow = GetRow(iRowHandle)
            If oRow Is Nothing OrElse String.IsNullOrEmpty(sFieldName) Then Return Nothing
            If TypeOf oRow Is DataRowView Then
                Dim drv = CType(oRow, DataRowView)
                If drv.Row.Table.Columns.Contains(sFieldName) Then Return drv(sFieldName)
                Return GetUnboundValue(ResolveHandle(iRowHandle), sFieldName)
            End If
            Dim pd = TypeDescriptor.GetProperties(oRow).Find(sFieldName, True)
            If pd IsNot Nothing Then Return pd.GetValue(oRow)
            Return GetUnboundValue(ResolveHandle(iRowHandle), sFieldName)
        End Function
        Friend Function GetRowCellValue(ByVal iRowHandle As Integer, ByVal oColumn As GridColumn) As Object
            If oColumn Is Nothing Then Return Nothing
            Return GetRowCellValue(iRowHandle, oColumn.FieldName)
        End Function
        Public Function GetFocusedRowCellValue(ByVal sFieldName As String) As Object
            Return GetRowCellValue(FocusedRowHandle, sFieldName)
        End Function
        Public Function GetFocusedRowCellValue(ByVal oColumn As GridColumn) As Object
            Return GetRowCellValue(FocusedRowHandle, oColumn)
        End Function
        Friend Function GetRowCellDisplayText(ByVal iRowHandle As Integer, ByVal oColumn As GridColumn) As String
            If oColumn Is Nothing Then Return ""
            Return DisplayText(iRowHandle, oColumn, GetRowCellValue(iRowHandle, oColumn))
        End Function
        Friend Function GetRowCellDisplayText(ByVal iRowHandle As Integer, ByVal sFieldName As String) As String
            Dim c = _columns.ColumnByFieldName(sFieldName)
            If c Is Nothing Then Return Convert.ToString(GetRowCellValue(iRowHandle, sFieldName))
            Return GetRowCellDisplayText(iRowHandle, c)
        End Function

        Friend Function DisplayText(ByVal iRowHandle As Integer, ByVal oColumn As GridColumn, ByVal oValue As Object) As String
            Dim s As String
            If oColumn.ColumnEdit IsNot Nothing AndAlso TypeOf oColumn.ColumnEdit Is RepositoryItemLookUpEditBase Then
                s = Convert.ToString(CType(oColumn.ColumnEdit, RepositoryItemLookUpEditBase).GetDisplayValueByKeyValue(oValue))
            Else
                s = oColumn.DisplayFormat.GetDisplayText(oValue)
            End If
            Return s
        End Function

        Private ReadOnly _unbound As New Dictionary(Of Object, Dictionary(Of String, Object))
        Private Function GetUnboundValue(ByVal iRow As Integer, ByVal sField As String) As Object
            Dim oRow = GetRow(iRow)
            If oRow Is Nothing Then Return Nothing
            Dim d As Dictionary(Of String, Object) = Nothing
            If _unbound.TryGetValue(RowKey(oRow), d) AndAlso d.ContainsKey(sField.ToLowerInvariant()) Then Return d(sField.ToLowerInvariant())
            Return Nothing
        End Function
        Private Shared Function RowKey(ByVal oRow As Object) As Object
            If TypeOf oRow Is DataRowView Then Return CType(oRow, DataRowView).Row
            Return oRow
        End Function

        ''' <summary>Writes a value into the row (the data row, the object's property, or an unbound column) and raises CellValueChanged.</summary>
        Friend Sub SetRowCellValue(ByVal iRowHandle As Integer, ByVal sFieldName As String, ByVal oValue As Object)
            Dim oRow = GetRow(iRowHandle)
            If oRow Is Nothing OrElse String.IsNullOrEmpty(sFieldName) Then Exit Sub
            If TypeOf oRow Is DataRowView AndAlso CType(oRow, DataRowView).Row.Table.Columns.Contains(sFieldName) Then
                Dim drv = CType(oRow, DataRowView)
                drv.Row(sFieldName) = If(oValue, DBNull.Value)
            ElseIf Not TypeOf oRow Is DataRowView AndAlso TypeDescriptor.GetProperties(oRow).Find(sFieldName, True) IsNot Nothing Then
                Dim pd = TypeDescriptor.GetProperties(oRow).Find(sFieldName, True)
                If oValue IsNot Nothing AndAlso Not pd.PropertyType.IsInstanceOfType(oValue) AndAlso Not IsDBNull(oValue) Then
                    Dim t = If(Nullable.GetUnderlyingType(pd.PropertyType), pd.PropertyType)
                    oValue = If(t.IsEnum, [Enum].ToObject(t, oValue), Convert.ChangeType(oValue, t))
                End If
                pd.SetValue(oRow, If(IsDBNull(oValue), Nothing, oValue))
            Else
                Dim k = RowKey(oRow)
                If Not _unbound.ContainsKey(k) Then _unbound(k) = New Dictionary(Of String, Object)
                _unbound(k)(sFieldName.ToLowerInvariant()) = oValue
            End If
            InvalidateRow(iRowHandle)
            ' An open editor on that row would write its old text back when it closes: it takes the new value.
            Dim g = InnerGrid
            If g IsNot Nothing AndAlso g.IsCurrentCellInEditMode AndAlso g.CurrentCell IsNot Nothing AndAlso g.CurrentCell.RowIndex = ResolveHandle(iRowHandle) Then
                Try
                    g.RefreshEdit()
                    _editStartValue = GetRowCellValue(iRowHandle, ColumnOfGridColumn(g.CurrentCell.ColumnIndex))
                Catch
                End Try
            End If
            RaiseEvent CellValueChanged(Me, New CellValueChangedEventArgs(ResolveHandle(iRowHandle), If(_columns.ColumnByFieldName(sFieldName), New GridColumn With {.FieldName = sFieldName}), oValue))
        End Sub
        Friend Sub SetRowCellValue(ByVal iRowHandle As Integer, ByVal oColumn As GridColumn, ByVal oValue As Object)
            If oColumn Is Nothing Then Exit Sub
            SetRowCellValue(iRowHandle, oColumn.FieldName, oValue)
        End Sub

        ''' <summary>Takes the row out of the data source.</summary>
        Friend Overridable Sub DeleteRow(ByVal iRowHandle As Integer)
            Dim lst = GetList()
            iRowHandle = ResolveHandle(iRowHandle)
            If lst Is Nothing OrElse iRowHandle < 0 OrElse iRowHandle >= lst.Count Then Exit Sub
            Dim iFocused = _focusedRow
            If TypeOf lst Is DataView Then
                CType(lst, DataView).Delete(iRowHandle)
            Else
                lst.RemoveAt(iRowHandle)
                If Not TypeOf lst Is IBindingList Then GridControl.RefreshDataSource()
            End If
            RefreshData()
            SetFocusedRowInternal(Math.Min(iFocused, RowCount - 1))
        End Sub
        Public Sub DeleteSelectedRows()
            For Each h In GetSelectedRows().OrderByDescending(Function(x) x)
                DeleteRow(h)
            Next
        End Sub

#End Region

#Region "focus and selection"
        Public Property FocusedRowHandle As Integer
            Get
                Return If(_focusedRow >= 0 AndAlso _focusedRow >= RowCount, If(RowCount > 0, RowCount - 1, GridControl.InvalidRowHandle), _focusedRow)
            End Get
            Set(value As Integer)
                value = ResolveHandle(value)
                If value >= RowCount Then value = RowCount - 1
                If value < 0 Then value = If(RowCount > 0 AndAlso value <> GridControl.InvalidRowHandle, 0, GridControl.InvalidRowHandle)
                SetFocusedRowInternal(value)
                MoveGridCurrent()
            End Set
        End Property

        Private Sub SetFocusedRowInternal(ByVal iNew As Integer)
            If iNew < 0 Then iNew = GridControl.InvalidRowHandle
            If iNew = _focusedRow Then Exit Sub
            Dim iPrev = _focusedRow
            _focusedRow = iNew
            RaiseEvent FocusedRowChanged(Me, New FocusedRowChangedEventArgs(iPrev, iNew))
        End Sub

        Public Property FocusedColumn As GridColumn
            Get
                ' A focused column dropped when it was hidden or taken out of the view gives way to the column of the grid's current cell.
                Dim g = InnerGrid
                Return If(_focusedColumn, If(g?.CurrentCell Is Nothing, Nothing, ColumnOfGridColumn(g.CurrentCell.ColumnIndex)))
            End Get
            Set(value As GridColumn)
                SetFocusedColumnInternal(value)
                MoveGridCurrent()
            End Set
        End Property

        Private Sub SetFocusedColumnInternal(ByVal col As GridColumn)
            If col Is _focusedColumn Then Exit Sub
            Dim prev = _focusedColumn
            _focusedColumn = col
            RaiseEvent FocusedColumnChanged(Me, New FocusedColumnChangedEventArgs(prev, col))
        End Sub

        Private Sub MoveGridCurrent()
            Dim g = InnerGrid
            If g Is Nothing OrElse _syncing > 0 Then Exit Sub
            If _focusedRow < 0 OrElse _focusedRow >= g.Rows.Count Then Exit Sub
            Dim iCol = -1
            If _focusedColumn IsNot Nothing Then iCol = IndexOfGridColumn(_focusedColumn)
            If iCol < 0 AndAlso g.CurrentCell IsNot Nothing Then iCol = g.CurrentCell.ColumnIndex
            If iCol < 0 Then iCol = g.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).Select(Function(c) c.Index).DefaultIfEmpty(-1).First()
            If iCol < 0 Then Exit Sub
            _syncing += 1
            Try
                g.CurrentCell = g.Rows(_focusedRow).Cells(iCol)
            Catch
            Finally
                _syncing -= 1
            End Try
        End Sub

        Private Function IndexOfGridColumn(ByVal col As GridColumn) As Integer
            Dim g = InnerGrid
            If g Is Nothing Then Return -1
            For Each c As DataGridViewColumn In g.Columns
                If c.Tag Is col Then Return c.Index
            Next
            Return -1
        End Function

        Friend Function ColumnOfGridColumn(ByVal iIndex As Integer) As GridColumn
            Dim g = InnerGrid
            If g Is Nothing OrElse iIndex < 0 OrElse iIndex >= g.Columns.Count Then Return Nothing
            Return TryCast(g.Columns(iIndex).Tag, GridColumn)
        End Function

        Public Sub MoveNext()
            If _focusedRow < RowCount - 1 Then FocusedRowHandle = _focusedRow + 1
        End Sub
        Public Property TopRowIndex As Integer
            Get
                Dim g = InnerGrid
                Return If(g Is Nothing OrElse g.Rows.Count = 0, 0, g.FirstDisplayedScrollingRowIndex)
            End Get
            Set(value As Integer)
                Dim g = InnerGrid
                If g IsNot Nothing AndAlso value >= 0 AndAlso value < g.Rows.Count Then
                    Try
                        g.FirstDisplayedScrollingRowIndex = value
                    Catch
                    End Try
                End If
            End Set
        End Property

        Friend Function GetSelectedRows() As Integer()
            Dim g = InnerGrid
            If g Is Nothing Then Return If(_focusedRow >= 0, New Integer() {_focusedRow}, New Integer() {})
            Dim rows = g.SelectedRows.Cast(Of DataGridViewRow).Select(Function(r) r.Index).ToList()
            If rows.Count = 0 Then rows = g.SelectedCells.Cast(Of DataGridViewCell).Select(Function(c) c.RowIndex).Distinct().ToList()
            If rows.Count = 0 AndAlso _focusedRow >= 0 Then rows.Add(_focusedRow)
            rows.Sort()
            Return rows.ToArray()
        End Function
        Public ReadOnly Property SelectedRowsCount As Integer
            Get
                Return GetSelectedRows().Length
            End Get
        End Property
        Public Sub SelectRow(ByVal iRowHandle As Integer)
            Dim g = InnerGrid
            If g IsNot Nothing AndAlso iRowHandle >= 0 AndAlso iRowHandle < g.Rows.Count Then g.Rows(iRowHandle).Selected = True
        End Sub
        Public Sub ClearSelection()
            Dim g = InnerGrid
            If g IsNot Nothing Then g.ClearSelection()
        End Sub
        Public Sub SelectAll()
            Dim g = InnerGrid
            If g IsNot Nothing Then g.SelectAll()
        End Sub
#End Region

#Region "editor"
        ''' <summary>
        ''' This gives the DataGridView's editing control (a TextBox or ComboBox here), not a
        ''' DevExpress BaseEdit. It is Nothing while no cell is being edited.
        ''' </summary>
        Public ReadOnly Property ActiveEditor As Control
            Get
                Dim g = InnerGrid
                Return If(g Is Nothing, Nothing, g.EditingControl)
            End Get
        End Property
        Public Sub ShowEditor()
            Dim g = InnerGrid
            If g IsNot Nothing AndAlso g.CurrentCell IsNot Nothing Then g.BeginEdit(True)
        End Sub
        Public Sub CloseEditor()
            Dim g = InnerGrid
            If g IsNot Nothing AndAlso g.IsCurrentCellInEditMode Then
                g.CommitEdit(DataGridViewDataErrorContexts.Commit)
                g.EndEdit()
            End If
        End Sub
#End Region

#Region "columns on the DataGridView"
        ''' <summary>
        ''' Unlike DevExpress, where BeginUpdate stops the view repainting until the matching
        ''' EndUpdate, this counter only holds back BuildGridColumns; the DataGridView keeps
        ''' painting, and data changes still show at once.
        ''' </summary>
        Public Overrides Sub BeginUpdate()
            _update += 1
        End Sub
        Public Overrides Sub EndUpdate()
            _update = Math.Max(0, _update - 1)
            If _update = 0 AndAlso _pendingColumns Then ColumnsChanged()
        End Sub
        Public Overrides Sub LayoutChanged()
            ColumnsChanged()
        End Sub

        Friend Sub ColumnsChanged()
            If _update > 0 Then _pendingColumns = True : Exit Sub
            _pendingColumns = False
            BuildGridColumns()
        End Sub

        Friend Sub ColumnReadOnlyChanged(ByVal col As GridColumn)
            Dim i = IndexOfGridColumn(col)
            If i < 0 OrElse _update > 0 Then ColumnsChanged() : Exit Sub
            InnerGrid.Columns(i).ReadOnly = Not (_optionsBehavior.Editable AndAlso Not _optionsBehavior.ReadOnly) OrElse col.ReadOnly OrElse Not col.OptionsColumn.AllowFocus
        End Sub

        Protected Overridable Sub ApplyViewOptions(ByVal g As DataGridView)
            g.MultiSelect = _optionsSelection.MultiSelect
        End Sub

        Friend Overrides Sub Attach(grid As GridControl)
            MyBase.Attach(grid)
            Dim g = grid.Grid
            AddHandler g.CurrentCellChanged, AddressOf Grid_CurrentCellChanged
            AddHandler g.CellValueChanged, AddressOf Grid_CellValueChanged
            AddHandler g.CurrentCellDirtyStateChanged, AddressOf Grid_DirtyStateChanged
            AddHandler g.CellBeginEdit, AddressOf Grid_CellBeginEdit
            AddHandler g.EditingControlShowing, AddressOf Grid_EditingControlShowing
            AddHandler g.CellEndEdit, AddressOf Grid_CellEndEdit
            AddHandler g.CellFormatting, AddressOf Grid_CellFormatting
            AddHandler g.Sorted, AddressOf Grid_Sorted
            AddHandler g.DataBindingComplete, AddressOf Grid_DataBindingComplete
            AddHandler g.CellParsing, AddressOf Grid_CellParsing
            AddHandler g.CellValidating, AddressOf Grid_CellValidating
            AddHandler g.CellContentClick, AddressOf Grid_CellContentClick
            BuildGridColumns()
        End Sub

        Friend Overrides Sub Detach()
            If GridControl IsNot Nothing Then
                Dim g = GridControl.Grid
                RemoveHandler g.CurrentCellChanged, AddressOf Grid_CurrentCellChanged
                RemoveHandler g.CellValueChanged, AddressOf Grid_CellValueChanged
                RemoveHandler g.CurrentCellDirtyStateChanged, AddressOf Grid_DirtyStateChanged
                RemoveHandler g.CellBeginEdit, AddressOf Grid_CellBeginEdit
                RemoveHandler g.EditingControlShowing, AddressOf Grid_EditingControlShowing
                RemoveHandler g.CellEndEdit, AddressOf Grid_CellEndEdit
                RemoveHandler g.CellFormatting, AddressOf Grid_CellFormatting
                RemoveHandler g.Sorted, AddressOf Grid_Sorted
                RemoveHandler g.DataBindingComplete, AddressOf Grid_DataBindingComplete
                RemoveHandler g.CellParsing, AddressOf Grid_CellParsing
                RemoveHandler g.CellValidating, AddressOf Grid_CellValidating
                RemoveHandler g.CellContentClick, AddressOf Grid_CellContentClick
            End If
            MyBase.Detach()
        End Sub

        Friend Overrides Sub OnDataSourceChanged()
            HookList()
            _expressionCache.Clear()
            _unbound.Clear()
            If _columns.Count = 0 AndAlso _optionsBehavior.AutoPopulateColumns Then
                PopulateColumns()
            Else
                BuildGridColumns()
            End If
            ApplySortInfo()
            SetFocusedRowInternal(If(RowCount > 0, 0, GridControl.InvalidRowHandle))
            If _focusedColumn Is Nothing Then SetFocusedColumnInternal(VisibleColumns.FirstOrDefault())
            MoveGridCurrent()
            MyBase.OnDataSourceChanged()
        End Sub

        Private Sub HookList()
            If _hookedList IsNot Nothing Then RemoveHandler _hookedList.ListChanged, AddressOf List_Changed
            _hookedList = TryCast(GetList(), IBindingList)
            If _hookedList IsNot Nothing Then AddHandler _hookedList.ListChanged, AddressOf List_Changed
        End Sub

        Private Sub List_Changed(sender As Object, e As ListChangedEventArgs)
            _expressionCache.Clear()
            ' An editor the user has not typed in holds no value of its own: the rows moved under it.
            Dim g = InnerGrid
            If g IsNot Nothing AndAlso g.IsCurrentCellInEditMode AndAlso Not g.IsCurrentCellDirty Then g.CancelEdit()
            If e.ListChangedType = ListChangedType.Reset OrElse e.ListChangedType = ListChangedType.ItemDeleted OrElse e.ListChangedType = ListChangedType.ItemAdded Then
                If _focusedRow >= RowCount Then SetFocusedRowInternal(RowCount - 1)
                If _focusedRow < 0 AndAlso RowCount > 0 Then SetFocusedRowInternal(0)
            End If
        End Sub

        ''' <summary>Makes a visible column for each field of the data source.</summary>
        Friend Sub PopulateColumns()
            BeginUpdate()
            _columns.Clear()
            Dim lst = GetList()
            Dim props As PropertyDescriptorCollection = Nothing
            If TypeOf lst Is ITypedList Then
                props = CType(lst, ITypedList).GetItemProperties(Nothing)
            ElseIf lst IsNot Nothing AndAlso lst.Count > 0 AndAlso lst(0) IsNot Nothing Then
                props = TypeDescriptor.GetProperties(lst(0))
            ElseIf lst IsNot Nothing AndAlso lst.GetType().IsGenericType Then
                props = TypeDescriptor.GetProperties(lst.GetType().GetGenericArguments()(0))
            End If
            If props IsNot Nothing Then
                For Each pd As PropertyDescriptor In props
                    If pd.PropertyType.IsGenericType AndAlso GetType(IEnumerable).IsAssignableFrom(pd.PropertyType) Then Continue For
                    If GetType(IList).IsAssignableFrom(pd.PropertyType) Then Continue For
                    _columns.AddVisible(pd.Name, pd.DisplayName)
                Next
            End If
            EndUpdate()
        End Sub
        Friend Sub PopulateColumns(ByVal oDataSource As Object)
            PopulateColumns()
        End Sub

        Private Sub BuildGridColumns()
            Dim g = InnerGrid
            If g Is Nothing Then Exit Sub
            _syncing += 1
            Try
                Dim lst = GetList()
                Dim bEditable = _optionsBehavior.Editable AndAlso Not _optionsBehavior.ReadOnly
                g.SuspendLayout()
                ' Mono's DataGridView fails clearing columns while a cell is current on bound rows,
                ' so the rows are unbound while the columns are rebuilt.
                Dim oSource = g.DataSource
                Try
                    g.CurrentCell = Nothing
                Catch
                End Try
                g.DataSource = Nothing
                g.Columns.Clear()
                For Each col In VisibleColumns
                    Dim t = GetColumnType(col)
                    Dim dgc As DataGridViewColumn
                    If TypeOf col.ColumnEdit Is RepositoryItemCheckEdit OrElse (col.ColumnEdit Is Nothing AndAlso t Is GetType(Boolean)) Then
                        Dim chk = New DataGridViewCheckBoxColumn With {.CellTemplate = New StoredValueCheckBoxCell}
                        If TypeOf col.ColumnEdit Is RepositoryItemCheckEdit Then
                            Dim ri = CType(col.ColumnEdit, RepositoryItemCheckEdit)
                            If Not TypeOf ri.ValueChecked Is Boolean Then chk.TrueValue = ri.ValueChecked : chk.FalseValue = ri.ValueUnchecked
                            chk.ThreeState = ri.AllowGrayed
                        End If
                        dgc = chk
                    ElseIf TypeOf col.ColumnEdit Is RepositoryItemComboBox AndAlso CType(col.ColumnEdit, RepositoryItemComboBox).Items.Cast(Of Object).All(Function(o) TypeOf o Is String) Then
                        Dim cbo As New DataGridViewComboBoxColumn With {.DisplayStyle = DataGridViewComboBoxDisplayStyle.ComboBox, .FlatStyle = FlatStyle.Flat}
                        For Each o In CType(col.ColumnEdit, RepositoryItemComboBox).Items
                            cbo.Items.Add(o)
                        Next
                        dgc = cbo
                    ElseIf TypeOf col.ColumnEdit Is RepositoryItemLookUpEditBase Then
                        Dim ri = CType(col.ColumnEdit, RepositoryItemLookUpEditBase)
                        Dim cbo As New DataGridViewComboBoxColumn With {.DisplayStyle = DataGridViewComboBoxDisplayStyle.ComboBox, .FlatStyle = FlatStyle.Flat}
                        Try
                            cbo.DataSource = ri.GetRows()
                            cbo.DisplayMember = ri.DisplayMember
                            cbo.ValueMember = ri.ValueMember
                        Catch
                        End Try
                        dgc = cbo
                    Else
                        dgc = New DataGridViewTextBoxColumn
                    End If
                    dgc.Tag = col
                    dgc.Name = If(col.Name <> "", col.Name, "col" & col.FieldName)
                    dgc.HeaderText = col.GetCaption
                    dgc.Width = Math.Max(col.MinWidth, col.Width)
                    dgc.FillWeight = Math.Max(1, col.Width)
                    dgc.SortMode = DataGridViewColumnSortMode.Automatic
                    If lst IsNot Nothing AndAlso HasField(lst, col.FieldName) Then dgc.DataPropertyName = col.FieldName
                    dgc.ReadOnly = Not bEditable OrElse col.ReadOnly OrElse Not col.OptionsColumn.AllowFocus
                    If col.DisplayFormat.FormatString <> "" AndAlso Not col.DisplayFormat.FormatString.Contains("{") Then dgc.DefaultCellStyle.Format = col.DisplayFormat.FormatString
                    If col.AppearanceCell.Options.UseTextOptions Then dgc.DefaultCellStyle.Alignment = CType(CInt(col.AppearanceCell.TextOptions.ToContentAlignment(ContentAlignment.MiddleLeft)), DataGridViewContentAlignment)
                    If col.AppearanceCell.Options.UseBackColor Then dgc.DefaultCellStyle.BackColor = col.AppearanceCell.BackColor
                    If col.AppearanceCell.Options.UseForeColor Then dgc.DefaultCellStyle.ForeColor = col.AppearanceCell.ForeColor
                    If col.AppearanceCell.Options.UseFont Then dgc.DefaultCellStyle.Font = col.AppearanceCell.Font
                    If col.AppearanceHeader.Options.UseTextOptions Then dgc.HeaderCell.Style.Alignment = CType(CInt(col.AppearanceHeader.TextOptions.ToContentAlignment(ContentAlignment.MiddleLeft)), DataGridViewContentAlignment)
                    dgc.Frozen = col.Fixed = FixedStyle.Left
                    g.Columns.Add(dgc)
                Next
                ApplyViewOptions(g)
                g.DataSource = oSource
                g.ResumeLayout()
            Finally
                _syncing -= 1
            End Try
            If _focusedColumn IsNot Nothing AndAlso Not (_focusedColumn.Visible AndAlso _columns.Contains(_focusedColumn)) Then _focusedColumn = Nothing
            MoveGridCurrent()
        End Sub

        Private Shared Function HasField(ByVal lst As IList, ByVal sField As String) As Boolean
            If String.IsNullOrEmpty(sField) Then Return False
            If TypeOf lst Is DataView Then Return CType(lst, DataView).Table.Columns.Contains(sField)
            If TypeOf lst Is ITypedList Then Return CType(lst, ITypedList).GetItemProperties(Nothing).Find(sField, True) IsNot Nothing
            If lst.Count > 0 AndAlso lst(0) IsNot Nothing Then Return TypeDescriptor.GetProperties(lst(0)).Find(sField, True) IsNot Nothing
            If lst.GetType().IsGenericType Then Return TypeDescriptor.GetProperties(lst.GetType().GetGenericArguments()(0)).Find(sField, True) IsNot Nothing
            Return False
        End Function

        Friend Sub BestFitColumn(ByVal col As GridColumn)
            Dim g = InnerGrid
            Dim i = IndexOfGridColumn(col)
            If g IsNot Nothing AndAlso i >= 0 Then g.AutoResizeColumn(i, DataGridViewAutoSizeColumnMode.AllCells)
        End Sub
        Public Sub BestFitColumns()
            Dim g = InnerGrid
            If g IsNot Nothing Then g.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
        End Sub

        Friend Sub ApplySort()
            Dim sorted = _columns.Where(Function(c) c.SortOrder <> DevExpress.Data.ColumnSortOrder.None).ToList()
            ApplySortTo(sorted.Select(Function(c) New GridColumnSortInfo(c, c.SortOrder)).ToList())
        End Sub
        Friend Sub ApplySortInfo()
            If _sortInfo.Count > 0 Then ApplySortTo(_sortInfo.ToList()) Else ApplySort()
        End Sub
        Private Sub ApplySortTo(ByVal items As List(Of GridColumnSortInfo))
            Dim dv = TryCast(GetList(), DataView)
            If dv Is Nothing Then Exit Sub
            Dim parts = items.Where(Function(s) s.Column IsNot Nothing AndAlso dv.Table.Columns.Contains(s.Column.FieldName)).
                              Select(Function(s) "[" & s.Column.FieldName & "]" & If(s.SortOrder = DevExpress.Data.ColumnSortOrder.Descending, " DESC", " ASC"))
            Dim sSort = String.Join(", ", parts)
            If sSort <> "" AndAlso dv.Sort <> sSort Then dv.Sort = sSort
        End Sub
        Public Sub BeginSort()
            BeginUpdate()
        End Sub
        Public Sub EndSort()
            EndUpdate()
            ApplySortInfo()
        End Sub

        Public Overrides Sub RefreshData()
            _expressionCache.Clear()
            Dim g = InnerGrid
            If g IsNot Nothing Then
                Dim cm = TryCast(g.BindingContext?(g.DataSource, g.DataMember), CurrencyManager)
                ' A binding list tells the grid of its changes itself; resetting it under Mono leaves the current cell on a row that is gone.
                If cm IsNot Nothing AndAlso Not TypeOf cm.List Is IBindingList Then cm.Refresh()
                g.Invalidate()
            End If
            If _focusedRow >= RowCount Then SetFocusedRowInternal(RowCount - 1)
        End Sub
        Friend Sub InvalidateRow(ByVal iRowHandle As Integer)
            Dim g = InnerGrid
            If g IsNot Nothing AndAlso iRowHandle >= 0 AndAlso iRowHandle < g.Rows.Count Then g.InvalidateRow(iRowHandle)
        End Sub

        ''' <summary>True when the row meets a filter expression (DataColumn expression syntax).</summary>
        Friend Function EvaluateExpression(ByVal sExpr As String, ByVal iRow As Integer) As Boolean
            Dim drv = TryCast(GetRow(iRow), DataRowView)
            If drv Is Nothing OrElse String.IsNullOrEmpty(sExpr) Then Return False
            Dim hs As HashSet(Of Object) = Nothing
            If Not _expressionCache.TryGetValue(sExpr, hs) Then
                hs = New HashSet(Of Object)
                Try
                    Dim dvTest As New DataView(drv.Row.Table, sExpr.Replace("==", "="), "", DataViewRowState.CurrentRows)
                    For Each r As DataRowView In dvTest
                        hs.Add(r.Row)
                    Next
                Catch
                End Try
                _expressionCache(sExpr) = hs
            End If
            Return hs.Contains(drv.Row)
        End Function

        ''' <summary>Writes the rows shown as comma-separated text.</summary>
        Public Sub ExportToCsv(ByVal sFilePath As String)
            Dim cols = VisibleColumns.Where(Function(c) c.OptionsColumn.Printable).ToList()
            Using sw As New IO.StreamWriter(sFilePath, False, Text.Encoding.UTF8)
                sw.WriteLine(String.Join(",", cols.Select(Function(c) Quote(c.GetCaption))))
                For i = 0 To RowCount - 1
                    Dim iRow = i
                    sw.WriteLine(String.Join(",", cols.Select(Function(c) Quote(GetRowCellDisplayText(iRow, c)))))
                Next
            End Using
        End Sub
        ''' <summary>The rows the view shows (the grid's list, e.g. the DataView of a table).</summary>
        Public ReadOnly Property DataSource As Object
            Get
                Return GetList()
            End Get
        End Property

        ''' <summary>Writes the rows shown as an HTML table.</summary>
        Public Sub ExportToHtml(ByVal stream As IO.Stream)
            ' DevExpress exports the view's formatting. This writes a bare bordered table of
            ' display texts with no colours or fonts, and it leaves the caller's stream open after
            ' flushing.
            Dim cols = VisibleColumns.Where(Function(c) c.OptionsColumn.Printable).ToList()
            Dim sw As New IO.StreamWriter(stream, New Text.UTF8Encoding(False), 4096, True)
            sw.WriteLine("<html><body><table border=""1"">")
            sw.WriteLine("<tr>" & String.Concat(cols.Select(Function(c) "<th>" & Net.WebUtility.HtmlEncode(c.GetCaption) & "</th>")) & "</tr>")
            For i = 0 To RowCount - 1
                Dim iRow = i
                sw.WriteLine("<tr>" & String.Concat(cols.Select(Function(c) "<td>" & Net.WebUtility.HtmlEncode(GetRowCellDisplayText(iRow, c)) & "</td>")) & "</tr>")
            Next
            sw.WriteLine("</table></body></html>")
            sw.Flush()
        End Sub

        ''' <summary>Writes the rows shown as an RTF table.</summary>
        Public Sub ExportToRtf(ByVal stream As IO.Stream)
            Dim cols = VisibleColumns.Where(Function(c) c.OptionsColumn.Printable).ToList()
            Dim sb As New Text.StringBuilder("{\rtf1\ansi ")
            Dim rowText = Function(cells As IEnumerable(Of String)) As String
                              Dim sbRow As New Text.StringBuilder("\trowd")
                              For k = 1 To cols.Count
                                  sbRow.Append("\cellx" & (k * 2000))
                              Next
                              For Each c In cells
                                  sbRow.Append(" " & RtfEscape(c) & "\cell")
                              Next
                              Return sbRow.Append("\row ").ToString()
                          End Function
            sb.Append(rowText(cols.Select(Function(c) c.GetCaption)))
            For i = 0 To RowCount - 1
                Dim iRow = i
                sb.Append(rowText(cols.Select(Function(c) GetRowCellDisplayText(iRow, c))))
            Next
            sb.Append("}")
            Dim bytes = Text.Encoding.ASCII.GetBytes(sb.ToString())
            stream.Write(bytes, 0, bytes.Length)
        End Sub
        Private Shared Function RtfEscape(ByVal s As String) As String
            Dim sb As New Text.StringBuilder
            For Each ch In If(s, "")
                If ch = "\"c OrElse ch = "{"c OrElse ch = "}"c Then
                    sb.Append("\" & ch)
                ElseIf AscW(ch) > 127 Then
                    sb.Append("\u" & AscW(ch).ToString() & "?")
                Else
                    sb.Append(ch)
                End If
            Next
            Return sb.ToString()
        End Function

        ''' <summary>PDF rendering is not part of this stand-in: writes the rows as an RTF table instead.</summary>
        Public Sub ExportToPdf(ByVal stream As IO.Stream)
            ExportToRtf(stream)
        End Sub

        ''' <summary>Writes the rows shown with the options' separator, as text, to a stream.</summary>
        Public Sub ExportToCsv(ByVal stream As IO.Stream, ByVal options As DevExpress.XtraPrinting.TextExportOptions)
            Dim opt = If(options, New DevExpress.XtraPrinting.CsvExportOptions)
            Dim cols = VisibleColumns.Where(Function(c) c.OptionsColumn.Printable).ToList()
            Dim q = Function(s As String) As String
                        s = If(s, "")
                        If opt.QuoteStringsWithSeparators AndAlso (s.Contains(opt.Separator) OrElse s.Contains("""")) Then Return """" & s.Replace("""", """""") & """"
                        Return s
                    End Function
            Dim sw As New IO.StreamWriter(stream, If(opt.Encoding, Text.Encoding.UTF8), 4096, True)
            sw.WriteLine(String.Join(opt.Separator, cols.Select(Function(c) q(c.GetCaption))))
            For i = 0 To RowCount - 1
                Dim iRow = i
                sw.WriteLine(String.Join(opt.Separator, cols.Select(Function(c) q(If(opt.TextExportMode = DevExpress.XtraPrinting.TextExportMode.Value, Convert.ToString(GetRowCellValue(iRow, c)), GetRowCellDisplayText(iRow, c))))))
            Next
            sw.Flush()
        End Sub
        ''' <summary>The spreadsheet formats are not written by this stand-in: the rows go out as comma-separated text.</summary>
        Public Sub ExportToXls(ByVal stream As IO.Stream)
            ExportToCsv(stream, New DevExpress.XtraPrinting.CsvExportOptions)
        End Sub
        ''' <summary>
        ''' Like ExportToXls, this writes separated text through ExportToCsv instead of a
        ''' spreadsheet workbook, so a file named .xlsx receives CSV content.
        ''' </summary>
        Public Sub ExportToXlsx(ByVal stream As IO.Stream)
            ExportToCsv(stream, New DevExpress.XtraPrinting.CsvExportOptions)
        End Sub

        Private Shared Function Quote(ByVal s As String) As String
            s = If(s, "")
            If s.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then Return """" & s.Replace("""", """""") & """"
            Return s
        End Function
#End Region

#Region "DataGridView events"
        Private Sub Grid_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
            If _syncing > 0 Then Exit Sub
            MoveGridCurrent()
        End Sub

        Private Sub Grid_CurrentCellChanged(sender As Object, e As EventArgs)
            If _syncing > 0 Then Exit Sub
            Dim g = InnerGrid
            If g Is Nothing OrElse g.CurrentCell Is Nothing Then Exit Sub
            ' The handlers of the first event may move or clear the current cell.
            Dim iRow = g.CurrentCell.RowIndex, col = ColumnOfGridColumn(g.CurrentCell.ColumnIndex)
            SetFocusedRowInternal(iRow)
            SetFocusedColumnInternal(col)
        End Sub

        Private _checkRaised As Boolean

        ''' <summary>Raises the check editor's CheckedChanged for a tick that reached the row without passing the dirty state (Mono).</summary>
        Private Sub RaiseCheckedChangedIfMissed(ByVal col As GridColumn, ByVal v As Object)
            Dim ri = TryCast(col.ColumnEdit, RepositoryItemCheckEdit)
            If ri Is Nothing Then Exit Sub
            If _checkRaised Then
                _checkRaised = False
                Exit Sub
            End If
            Dim editor As New DevExpress.XtraEditors.CheckEdit
            editor.Properties.ValueChecked = ri.ValueChecked : editor.Properties.ValueUnchecked = ri.ValueUnchecked
            editor.EditValue = v
            ri.RaiseCheckedChanged(editor)
        End Sub

        Private Sub Grid_CellContentClick(sender As Object, e As DataGridViewCellEventArgs)
            Dim g = InnerGrid
            If g Is Nothing OrElse e.RowIndex < 0 OrElse Not TypeOf g.Columns(e.ColumnIndex) Is DataGridViewCheckBoxColumn Then Exit Sub
            If g.IsCurrentCellDirty Then Grid_DirtyStateChanged(sender, EventArgs.Empty)
        End Sub

        Private Sub Grid_DirtyStateChanged(sender As Object, e As EventArgs)
            Dim g = InnerGrid
            If g IsNot Nothing AndAlso g.IsCurrentCellDirty AndAlso TypeOf g.CurrentCell Is DataGridViewCheckBoxCell Then
                Dim ri = TryCast(ColumnOfGridColumn(g.CurrentCell.ColumnIndex)?.ColumnEdit, RepositoryItemCheckEdit)
                If ri IsNot Nothing Then
                    Dim oNew = g.CurrentCell.EditedFormattedValue
                    Dim editor As New DevExpress.XtraEditors.CheckEdit
                    editor.Properties.ValueChecked = ri.ValueChecked : editor.Properties.ValueUnchecked = ri.ValueUnchecked
                    editor.CheckState = If(TypeOf oNew Is CheckState, CType(oNew, CheckState), If(CBool(If(oNew, False)), CheckState.Checked, CheckState.Unchecked))
                    ri.RaiseCheckedChanged(editor)
                    _checkRaised = True
                End If
            End If
            If g IsNot Nothing AndAlso g.IsCurrentCellDirty AndAlso (TypeOf g.CurrentCell Is DataGridViewCheckBoxCell OrElse TypeOf g.CurrentCell Is DataGridViewComboBoxCell) Then
                g.CommitEdit(DataGridViewDataErrorContexts.Commit)
            End If
        End Sub

        Private Sub Grid_CellParsing(sender As Object, e As DataGridViewCellParsingEventArgs)
            If e.Value Is Nothing OrElse Not TypeOf e.Value Is String Then Exit Sub
            Dim col = ColumnOfGridColumn(e.ColumnIndex)
            If col Is Nothing Then Exit Sub
            If CStr(e.Value) = "" AndAlso e.DesiredType IsNot GetType(String) Then
                e.Value = DBNull.Value : e.ParsingApplied = True
            End If
        End Sub

        ''' <summary>
        ''' A value typed into a row of a view sorted by its data source goes in as the row's pending edit, and the row
        ''' takes its sorted place once the grid is done with the cell (Grid_CellEndEdit): a row moved under the grid's own
        ''' commit has the grid rebuild its rows while it still works on them (the value went into each row that came under the cell).
        ''' </summary>
        Private Sub Grid_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs)
            Dim drv = TryCast(GetRow(e.RowIndex), DataRowView)
            If drv Is Nothing OrElse drv.IsEdit OrElse drv.DataView.Sort = "" Then Exit Sub
            drv.BeginEdit()
            _drvPending = drv
        End Sub
        Private _drvPending As DataRowView

        Private Sub EndPendingRow()
            Dim drv = _drvPending, g = InnerGrid
            _drvPending = Nothing
            If drv Is Nothing OrElse Not drv.IsEdit OrElse g Is Nothing Then Exit Sub
            ' The cell the grid went on to is left first and opened again: its editor belongs to the rows as they stand now.
            Dim bEditing = g.IsCurrentCellInEditMode
            If bEditing Then
                If g.IsCurrentCellDirty Then g.EndEdit() Else g.CancelEdit()
            End If
            drv.EndEdit()
            If bEditing Then g.BeginEdit(True)
        End Sub

        Private Sub Grid_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
            If _syncing > 0 OrElse e.RowIndex < 0 OrElse Not _inEdit Then Exit Sub
            Dim col = ColumnOfGridColumn(e.ColumnIndex)
            If col Is Nothing Then Exit Sub
            _expressionCache.Clear()
            Dim g = InnerGrid
            Dim v As Object
            If g.Columns(e.ColumnIndex).DataPropertyName = "" Then
                v = g.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
                Dim oRow = GetRow(e.RowIndex)
                If oRow IsNot Nothing Then
                    Dim k = RowKey(oRow)
                    If Not _unbound.ContainsKey(k) Then _unbound(k) = New Dictionary(Of String, Object)
                    _unbound(k)(col.FieldName.ToLowerInvariant()) = v
                End If
            Else
                v = GetRowCellValue(e.RowIndex, col)
                If Object.Equals(v, _editStartValue) Then Exit Sub
                _editStartValue = v
            End If
            If TypeOf g.Columns(e.ColumnIndex) Is DataGridViewCheckBoxColumn Then RaiseCheckedChangedIfMissed(col, v)
            RaiseEvent CellValueChanged(Me, New CellValueChangedEventArgs(e.RowIndex, col, v))
        End Sub

        Private _inEdit As Boolean

        Private Sub Grid_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs)
            _inEdit = True
            _editStartValue = GetRowCellValue(e.RowIndex, ColumnOfGridColumn(e.ColumnIndex))
        End Sub
        Private _editStartValue As Object

        Private Sub Grid_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs)
            Dim col = ColumnOfGridColumn(InnerGrid.CurrentCell.ColumnIndex)
            Dim tb = TryCast(e.Control, TextBox)
            If tb IsNot Nothing Then
                RemoveHandler tb.KeyPress, AddressOf Editor_KeyPress
                tb.Tag = col
                AddHandler tb.KeyPress, AddressOf Editor_KeyPress
                If col IsNot Nothing AndAlso TypeOf col.ColumnEdit Is RepositoryItemTextEdit AndAlso CType(col.ColumnEdit, RepositoryItemTextEdit).MaxLength > 0 Then
                    tb.MaxLength = CType(col.ColumnEdit, RepositoryItemTextEdit).MaxLength
                Else
                    tb.MaxLength = 32767
                End If
            End If
            If _syncing = 0 Then RaiseEvent ShownEditor(Me, EventArgs.Empty)
        End Sub

        Private Sub Editor_KeyPress(sender As Object, e As KeyPressEventArgs)
            Dim col = TryCast(CType(sender, Control).Tag, GridColumn)
            If col Is Nothing OrElse col.ColumnEdit Is Nothing Then Exit Sub
            Dim ri = TryCast(col.ColumnEdit, RepositoryItemTextEdit)
            If ri IsNot Nothing AndAlso Not ri.Mask.AllowsChar(e.KeyChar) Then e.Handled = True
        End Sub

        Private Sub Grid_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs)
            _inEdit = False
            ' While the grid goes to another cell, the row moves once it is there.
            If _drvPending IsNot Nothing Then
                If CType(InnerGrid, DevExpress.XtraGrid.InnerGrid).Moving Then InnerGrid.BeginInvoke(New Action(AddressOf EndPendingRow)) Else EndPendingRow()
            End If
        End Sub

        Private Sub Grid_Sorted(sender As Object, e As EventArgs)
            _expressionCache.Clear()
            Dim g = InnerGrid
            If g IsNot Nothing AndAlso g.CurrentCell IsNot Nothing Then SetFocusedRowInternal(g.CurrentCell.RowIndex)
        End Sub

        Private Sub Grid_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
            If e.RowIndex < 0 Then Exit Sub
            Dim col = ColumnOfGridColumn(e.ColumnIndex)
            If col Is Nothing Then Exit Sub
            Dim g = InnerGrid
            If g.Columns(e.ColumnIndex).DataPropertyName = "" AndAlso Not TypeOf g.Columns(e.ColumnIndex) Is DataGridViewCheckBoxColumn Then
                Dim v = GetRowCellValue(e.RowIndex, col)
                If v IsNot Nothing Then e.Value = v
            End If
            If TypeOf g.Columns(e.ColumnIndex) Is DataGridViewTextBoxColumn Then
                Dim bCustom = col.DisplayFormat.FormatString.Contains("{")
                If bCustom Then
                    e.Value = DisplayText(e.RowIndex, col, GetRowCellValue(e.RowIndex, col))
                    e.FormattingApplied = True
                End If
            End If
            Dim app As New AppearanceObject
            For Each fc In _formatConditions
                If (fc.ApplyToRow OrElse fc.Column Is col OrElse fc.Column Is Nothing) AndAlso fc.Matches(Me, e.RowIndex) Then app.Assign(fc.Appearance)
            Next
            OnRowCellStyle(e.RowIndex, col, e.Value, app)
            If app.Options.UseBackColor AndAlso Not app.BackColor.IsEmpty Then e.CellStyle.BackColor = app.BackColor
            If app.Options.UseForeColor AndAlso Not app.ForeColor.IsEmpty Then e.CellStyle.ForeColor = app.ForeColor
            If app.Options.UseFont AndAlso app.Font IsNot Nothing Then e.CellStyle.Font = app.Font
            ' Without the focused-row appearance a selected row keeps its own colours.
            If Not _optionsSelection.EnableAppearanceFocusedRow Then
                e.CellStyle.SelectionBackColor = If(e.CellStyle.BackColor.IsEmpty, g.DefaultCellStyle.BackColor, e.CellStyle.BackColor)
                e.CellStyle.SelectionForeColor = If(e.CellStyle.ForeColor.IsEmpty, g.DefaultCellStyle.ForeColor, e.CellStyle.ForeColor)
            End If
        End Sub

        Protected Overridable Sub OnRowCellStyle(ByVal iRow As Integer, ByVal col As GridColumn, ByVal oValue As Object, ByVal app As AppearanceObject)
        End Sub
#End Region
    End Class

    ''' <summary>
    ''' The grid's check cell. Mono's check cell draws and toggles a Boolean value alone, so a value that the column's
    ''' editor stores for a tick (ValueChecked, such as 1) is read as True, and any other as False.
    ''' </summary>
    Friend Class StoredValueCheckBoxCell
        Inherits DataGridViewCheckBoxCell
        Protected Overrides Function GetValue(ByVal rowIndex As Integer) As Object
            Dim v = MyBase.GetValue(rowIndex)
            Dim ri = TryCast(TryCast(OwningColumn?.Tag, GridColumn)?.ColumnEdit, RepositoryItemCheckEdit)
            If ri Is Nothing OrElse TypeOf ri.ValueChecked Is Boolean OrElse v Is Nothing OrElse IsDBNull(v) Then Return v
            Return Object.Equals(Convert.ToString(v), Convert.ToString(ri.ValueChecked))
        End Function
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Grid

    Public Enum GridMultiSelectMode
        RowSelect = 0
        CellSelect = 1
        CheckBoxRowSelect = 2
    End Enum

    Public Enum GroupFooterShowMode
        Hidden = 0
        VisibleIfExpanded = 1
        VisibleAlways = 2
    End Enum

    Friend Enum NewItemRowPosition
        None = 0
        Top = 1
        Bottom = 2
    End Enum

    Public Class GridOptionsView
        Inherits Base.ColumnViewOptionsView
        Private _indicator As Boolean = True, _headers As Boolean = True, _autoWidth As Boolean = True
        ''' <summary>
        ''' These settings are stored only, because this stub has no group panel and no grouping.
        ''' ShowGroupPanel, ShowFooter, GroupFooterShowMode and GridView.GroupSummary change
        ''' nothing, while DevExpress shows the group panel by default.
        ''' </summary>
        Public Property ShowGroupPanel As Boolean = True
        Public Property ShowIndicator As Boolean
            Get
                Return _indicator
            End Get
            Set(value As Boolean)
                _indicator = value : Owner?.ColumnsChanged()
            End Set
        End Property
        Friend Property ShowColumnHeaders As Boolean
            Get
                Return _headers
            End Get
            Set(value As Boolean)
                _headers = value : Owner?.ColumnsChanged()
            End Set
        End Property
        Public Property ColumnAutoWidth As Boolean
            Get
                Return _autoWidth
            End Get
            Set(value As Boolean)
                _autoWidth = value : Owner?.ColumnsChanged()
            End Set
        End Property
        Public Property ShowFooter As Boolean
        Friend Property NewItemRowPosition As NewItemRowPosition
        Public Property GroupFooterShowMode As GroupFooterShowMode
        Friend Property ShowPreview As Boolean
    End Class

    Public Class GridOptionsCustomization
        ''' <summary>
        ''' AllowFilter, AllowGroup, AllowQuickHideColumns and AllowRowSizing are stored but never
        ''' applied. Only AllowSort, AllowColumnMoving and AllowColumnResizing reach the
        ''' DataGridView, in GridView.ApplyViewOptions.
        ''' </summary>
        Public Property AllowFilter As Boolean = True
        Public Property AllowGroup As Boolean = True
        Public Property AllowQuickHideColumns As Boolean = True
        Public Property AllowSort As Boolean = True
        Public Property AllowColumnMoving As Boolean = True
        Public Property AllowColumnResizing As Boolean = True
        Public Property AllowRowSizing As Boolean
    End Class

    Public Class GridOptionsNavigation
        ''' <summary>
        ''' EnterMoveNextColumn is stored only. Enter keeps the DataGridView's own behaviour of
        ''' moving down a row, rather than moving to the next column as in DevExpress.
        ''' </summary>
        Public Property EnterMoveNextColumn As Boolean
        Public Property UseTabKey As Boolean = True
    End Class

    Public Class GridOptionsMenu
        Public Property ShowGroupSummaryEditorItem As Boolean
    End Class

    ''' <summary>
    ''' This stub has no printing, so these options are stored and never read.
    ''' </summary>
    Public Class GridOptionsPrint
        Public Property PrintFooter As Boolean = True
        Public Property ExpandAllDetails As Boolean
        Public Property PrintDetails As Boolean
    End Class

    Public Class GridViewAppearances
        Public ReadOnly Property HeaderPanel As New AppearanceObject
        Public ReadOnly Property Row As New AppearanceObject
        Public ReadOnly Property SelectedRow As New AppearanceObject
        Public ReadOnly Property Empty As New AppearanceObject
        Public ReadOnly Property Preview As New AppearanceObject
    End Class

    Public Class RowStyleEventArgs
        Inherits EventArgs
        Public Sub New(ByVal iRowHandle As Integer, ByVal oAppearance As AppearanceObject)
            RowHandle = iRowHandle : Appearance = oAppearance
        End Sub
        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Appearance As AppearanceObject
        ''' <summary>
        ''' State is never set, so it is always 0 here. In DevExpress it is a GridRowCellState that
        ''' tells whether the row is focused or selected.
        ''' </summary>
        Public ReadOnly Property State As Integer
    End Class
    Public Delegate Sub RowStyleEventHandler(ByVal sender As Object, ByVal e As RowStyleEventArgs)

    ''' <summary>The table view of a GridControl.</summary>
    Public Class GridView
        Inherits Base.ColumnView
        Private ReadOnly _optionsView As New GridOptionsView
        Public Event RowStyle As RowStyleEventHandler

        Public Sub New()
            MyBase.New()
            _optionsView.Owner = Me
        End Sub
        Public Sub New(ByVal grid As GridControl)
            Me.New()
            GridControl = grid
        End Sub

        Public ReadOnly Property OptionsView As GridOptionsView
            Get
                Return _optionsView
            End Get
        End Property
        Public ReadOnly Property OptionsCustomization As New GridOptionsCustomization
        Public ReadOnly Property OptionsNavigation As New GridOptionsNavigation
        Public ReadOnly Property OptionsMenu As New GridOptionsMenu
        Public ReadOnly Property OptionsPrint As New GridOptionsPrint
        Public ReadOnly Property GroupSummary As New GridGroupSummaryItemCollection
        ''' <summary>
        ''' ColumnPanelRowHeight is stored but never applied to the header height. RowHeight reaches
        ''' the row template only when it is positive, so the default of -1 keeps the DataGridView's
        ''' own height.
        ''' </summary>
        Public Property ColumnPanelRowHeight As Integer = -1
        Public Property RowHeight As Integer = -1

        Protected Overrides Sub ApplyViewOptions(g As DataGridView)
            MyBase.ApplyViewOptions(g)
            g.RowHeadersVisible = _optionsView.ShowIndicator
            g.ColumnHeadersVisible = _optionsView.ShowColumnHeaders
            g.AutoSizeColumnsMode = If(_optionsView.ColumnAutoWidth, DataGridViewAutoSizeColumnsMode.Fill, DataGridViewAutoSizeColumnsMode.None)
            g.AllowUserToOrderColumns = OptionsCustomization.AllowColumnMoving
            g.AllowUserToResizeColumns = OptionsCustomization.AllowColumnResizing
            g.StandardTab = Not OptionsNavigation.UseTabKey
            ' Unlike DevExpress, an editable view always gets cell selection here, so RowSelect
            ' holds only for a view that is not editable or is read-only. CheckBoxRowSelect adds
            ' no check column and is handled exactly like RowSelect.
            g.SelectionMode = If(OptionsSelection.MultiSelectMode = GridMultiSelectMode.CellSelect OrElse (OptionsBehavior.Editable AndAlso Not OptionsBehavior.ReadOnly), DataGridViewSelectionMode.CellSelect, DataGridViewSelectionMode.FullRowSelect)
            If Not OptionsCustomization.AllowSort Then
                For Each c As DataGridViewColumn In g.Columns
                    c.SortMode = DataGridViewColumnSortMode.NotSortable
                Next
            End If
            If RowHeight > 0 Then g.RowTemplate.Height = RowHeight
            If Appearance.HeaderPanel.Options.UseForeColor Then
                g.EnableHeadersVisualStyles = False
                g.ColumnHeadersDefaultCellStyle.ForeColor = Appearance.HeaderPanel.ForeColor
            End If
            If Appearance.HeaderPanel.Options.UseFont Then g.ColumnHeadersDefaultCellStyle.Font = Appearance.HeaderPanel.Font
            If Appearance.Row.Options.UseFont Then g.DefaultCellStyle.Font = Appearance.Row.Font
        End Sub

        ''' <summary>
        ''' Here RowStyle is raised once for each cell the DataGridView formats, not once per row as
        ''' in DevExpress. Its appearance already holds the matching format conditions, and colours
        ''' set on it apply to that one cell only.
        ''' </summary>
        Protected Overrides Sub OnRowCellStyle(iRow As Integer, col As GridColumn, oValue As Object, app As AppearanceObject)
            RaiseEvent RowStyle(Me, New RowStyleEventArgs(iRow, app))
        End Sub

        ''' <summary>What lies under a point of the grid.</summary>
        Public Function CalcHitInfo(ByVal pt As Point) As GridHitInfo
            Dim hi As New GridHitInfo
            Dim g = InnerGrid
            If g Is Nothing Then Return hi
            Dim ht = g.HitTest(pt.X, pt.Y)
            hi.HitPoint = pt
            ' Only cells, row headers and column headers are told apart. Any other place,
            ' including the top-left corner and the space below the last row, gives EmptyRow.
            ' Unlike DevExpress, ColumnEdge, GroupPanel and Footer are never produced, and None
            ' comes back only when the view has no grid it drives.
            Select Case ht.Type
                Case DataGridViewHitTestType.Cell
                    hi.RowHandle = ht.RowIndex : hi.Column = ColumnOfGridColumn(ht.ColumnIndex) : hi.HitTest = GridHitTest.RowCell
                Case DataGridViewHitTestType.RowHeader
                    hi.RowHandle = ht.RowIndex : hi.HitTest = GridHitTest.RowIndicator
                Case DataGridViewHitTestType.ColumnHeader
                    hi.Column = ColumnOfGridColumn(ht.ColumnIndex) : hi.HitTest = GridHitTest.Column
                Case Else
                    hi.HitTest = GridHitTest.EmptyRow
            End Select
            Return hi
        End Function
        Public Function CalcHitInfo(ByVal x As Integer, ByVal y As Integer) As GridHitInfo
            Return CalcHitInfo(New Point(x, y))
        End Function

        Public Function GetViewInfo() As GridViewInfo
            Return New GridViewInfo(Me)
        End Function

        ''' <summary>
        ''' This is empty because this stub has no master-detail rows. DevExpress expands the row to
        ''' show its detail view.
        ''' </summary>
        Public Sub ExpandMasterRow(ByVal iRowHandle As Integer)
        End Sub
        ''' <summary>
        ''' This always returns Nothing, whereas DevExpress returns the detail view of an expanded
        ''' master row.
        ''' </summary>
        Public Function GetDetailView(ByVal iRowHandle As Integer, ByVal iRelationIndex As Integer) As Base.BaseView
            Return Nothing
        End Function
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Grid.ViewInfo

    Friend Enum GridHitTest
        None = 0
        ColumnButton = 1
        Column = 2
        ColumnEdge = 3
        RowIndicator = 4
        RowCell = 5
        Row = 6
        EmptyRow = 7
        GroupPanel = 8
        Footer = 9
    End Enum

    Public Class GridHitInfo
        Public Property RowHandle As Integer = GridControl.InvalidRowHandle
        Public Property Column As GridColumn
        Friend Property HitTest As GridHitTest
        Friend Property HitPoint As Point
        Public ReadOnly Property InRowCell As Boolean
            Get
                Return HitTest = GridHitTest.RowCell
            End Get
        End Property
    End Class

    Public Class GridCellInfo
        Public Sub New(ByVal iRowHandle As Integer, ByVal oColumn As GridColumn, ByVal rBounds As Rectangle)
            RowHandle = iRowHandle : Column = oColumn : Bounds = rBounds
        End Sub
        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property Bounds As Rectangle
    End Class

    Public Class GridViewInfo
        Private ReadOnly _view As GridView
        Public Sub New(ByVal view As GridView)
            _view = view
        End Sub
        Public Function GetGridCellInfo(ByVal iRowHandle As Integer, ByVal oColumn As GridColumn) As GridCellInfo
            Dim g = _view.InnerGrid
            Dim r As Rectangle = Rectangle.Empty
            If g IsNot Nothing Then
                For Each c As DataGridViewColumn In g.Columns
                    If c.Tag Is oColumn AndAlso iRowHandle >= 0 AndAlso iRowHandle < g.Rows.Count Then r = g.GetCellDisplayRectangle(c.Index, iRowHandle, False)
                Next
            End If
            Return New GridCellInfo(iRowHandle, oColumn, r)
        End Function
        Public Function GetGridCellInfo(ByVal hi As GridHitInfo) As GridCellInfo
            Return GetGridCellInfo(hi.RowHandle, hi.Column)
        End Function
    End Class

End Namespace
