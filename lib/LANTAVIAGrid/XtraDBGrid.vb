' Wraps a DevExpress GridControl so that screens can fill it from a named database configuration
' and address cells by data row and column index. InitialiseGrid stores the connector and handler
' and reads the query and column layout. RefreshData builds the final SQL through GetQuery, runs
' it through the connector and binds the first table. Binding, table style changes and
' InitialiseGrid all lead to ApplyColumns, which rebuilds the view's columns, and to HookView,
' which attaches focus and row-style handlers once per view. Settings such as AllowSorting,
' SelectFullRow, ReadOnly and HeaderForeColor are kept in fields so ApplyColumns can apply them
' again after a rebuild. RefreshData does nothing until InitialiseGrid has supplied a connector
' and a statement has been set.
Imports DevExpress.XtraGrid.Views.Grid

''' <summary>
''' The data grid of the LANTAVIA screens: a GridControl that reads its query and its columns from
''' the database configuration named at InitialiseGrid ([SQL_Statements] and [GridInfo]), fills
''' itself with RefreshData (putting SQLVariables in place of their %NAME% markers), lays its
''' columns out from GridColumnInfo or TableStyles, and is read and written by row and column
''' index like the Windows Forms DataGrid (Item, CurrentRowIndex, CurrentCell, ColIndex).
''' </summary>
Public Class XtraDBGrid
    Inherits DevExpress.XtraGrid.GridControl

    ''' <summary>
    ''' Raised by View_FocusChanged whenever the hooked view's focused row or focused column
    ''' changes, with the grid itself as sender.
    ''' </summary>
    Public Event CurrentCellChanged(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>The columns of the grid, from [GridInfo] or set by the screen.</summary>
    Public GridColumnInfo() As LANTAVIA.Entities.TB_GridColumnInfoType

    ''' <summary>
    ''' When True (the default), InitialiseGrid replaces any GridColumnInfo with the [GridInfo]
    ''' rows. When False, columns the screen has already set are kept, and [GridInfo] is read only
    ''' if none were set.
    ''' </summary>
    Public Property AutoFillGridColumnInfo As Boolean = True
    ''' <summary>
    ''' Query text that may hold %NAME% markers. InitialiseGrid overwrites it only when a
    ''' [SQL_Statements] row matches the grid name.
    ''' </summary>
    Public Property SQL_Statement As String = ""
    Public Property Order_By As String = ""
    Public Property ParamName As String = ""
    ''' <summary>
    ''' GetQuery uses it only when it implements iQueryGeneration; any other object is ignored.
    ''' </summary>
    Public Property QueryObject As Object
    Public Property FieldCalculationObject As Object
    ''' <summary>Seconds the last RefreshData took to read its rows.</summary>
    Public Property GetDataTime As Decimal
    ''' <summary>
    ''' When above zero, RefreshData scrolls after binding so that this visible row index is at the
    ''' top; the Long is narrowed with CInt.
    ''' </summary>
    Public Property ShowTopRow As Long
    Public Property NextControl As Control
    Public Property PreviousControl As Control
    ''' <summary>Row colours by the value of ColourField.</summary>
    Public Property ColourCache As New Dictionary(Of String, Color)
    ''' <summary>
    ''' Name of a bound table column whose value, as text, is looked up in ColourCache.
    ''' View_RowStyle colours nothing when it is empty or missing from the table.
    ''' </summary>
    Public Property ColourField As String = ""
    Public Property ColourRows As Boolean
    ''' <summary>
    ''' Created with this grid as owner so that adding or removing a style rebuilds the columns;
    ''' ApplyColumns reads only the first style.
    ''' </summary>
    Public ReadOnly Property TableStyles As New GridTableStylesCollection(Me)

    ''' <summary>
    ''' Keys ignore case. They are replaced as literal text, so a key must include its percent signs
    ''' to match a marker.
    ''' </summary>
    Private ReadOnly _dicSQLVariables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Held as Object; its GetDataSet and GetErrorException are called late-bound.
    ''' </summary>
    Private _oConnector As Object
    ''' <summary>
    ''' Also supplies menu permissions and language formats. When it is Nothing, ReportError
    ''' rethrows instead of reporting.
    ''' </summary>
    Private _chlHandler As CentralHandlerLibrary.IHandler
    Private _sGridName As String = ""
    ''' <summary>
    ''' Backing fields keep each setting so ApplyColumns can apply it again to a rebuilt or replaced
    ''' view.
    ''' </summary>
    Private _bAllowSorting As Boolean = True
    Private _bSelectFullRow As Boolean
    Private _bReadOnly As Boolean
    Private _clrHeaderForeColor As Color = SystemColors.ControlText
    Private _ctxMenu As ContextMenuStrip
    ''' <summary>
    ''' The view whose events are currently attached, so HookView neither adds handlers twice nor
    ''' leaves them on a replaced view.
    ''' </summary>
    Private _gdvHooked As GridView

    ''' <summary>Values for the %NAME% markers of SQL_Statement.</summary>
    Public Property SQLVariables(ByVal sMarker As String) As String
        Get
            ' An unknown marker returns Nothing; GetQuery then strips that marker from the SQL.
            Dim sValue As String = Nothing
            _dicSQLVariables.TryGetValue(sMarker, sValue)
            Return sValue
        End Get
        Set(ByVal Value As String)
            ' Storing Nothing keeps the entry, and GetQuery replaces it with an empty string.
            _dicSQLVariables(sMarker) = Value
        End Set
    End Property

    Public Property AllowSorting As Boolean
        Get
            Return _bAllowSorting
        End Get
        Set(ByVal Value As Boolean)
            _bAllowSorting = Value
            ' Applied to the current view at once; ApplyColumns applies it again to any later
            ' view.
            If View IsNot Nothing Then View.OptionsCustomization.AllowSort = Value
        End Set
    End Property

    Public Property SelectFullRow As Boolean
        Get
            Return _bSelectFullRow
        End Get
        Set(ByVal Value As Boolean)
            _bSelectFullRow = Value
            ' With focused-cell appearance turned off, the whole focused row is drawn alike, which
            ' looks like full-row selection.
            If View IsNot Nothing Then View.OptionsSelection.EnableAppearanceFocusedCell = Not Value
        End Set
    End Property

    Public Property [ReadOnly] As Boolean
        Get
            Return _bReadOnly
        End Get
        Set(ByVal Value As Boolean)
            _bReadOnly = Value
            ' ApplyColumns applies only True again; False leaves a later view's own Editable
            ' setting untouched.
            If View IsNot Nothing Then View.OptionsBehavior.Editable = Not Value
        End Set
    End Property

    Public Property HeaderForeColor As Color
        Get
            Return _clrHeaderForeColor
        End Get
        Set(ByVal Value As Color)
            _clrHeaderForeColor = Value
            If View IsNot Nothing Then View.Appearance.HeaderPanel.ForeColor = Value
        End Set
    End Property

    ''' <summary>The view of the grid (an XtraDBGridView).</summary>
    Public Shadows Property MainView As XtraDBGridView
        Get
            ' Nothing when the main view is a plain GridView, although the private View property
            ' still works on it.
            Return TryCast(MyBase.MainView, XtraDBGridView)
        End Get
        Set(ByVal Value As XtraDBGridView)
            MyBase.MainView = Value
            ' Only the event hooks follow a new view; its columns are not rebuilt here.
            HookView()
        End Set
    End Property

    ''' <summary>The rows shown: a DataView (a DataTable is shown through its DefaultView).</summary>
    Public Overrides Property DataSource As Object
        Get
            Return MyBase.DataSource
        End Get
        Set(ByVal Value As Object)
            ' A DataTable is bound through its DefaultView, so Rows() and Item use the same
            ' DataView positions that GetDataSourceRowIndex returns.
            If TypeOf Value Is DataTable Then Value = DirectCast(Value, DataTable).DefaultView
            MyBase.DataSource = Value
            ' Columns are rebuilt after binding and the view is hooked, so each new data source is
            ' laid out from the configuration.
            ApplyColumns()
            HookView()
        End Set
    End Property

    Public ReadOnly Property Rows_Count As Integer
        Get
            Dim dtvRows As DataView = Rows()
            ' 0 when nothing is bound or the source is neither a DataTable nor a DataView.
            Return If(dtvRows Is Nothing, 0, dtvRows.Count)
        End Get
    End Property

    ''' <summary>The data row (index in the DataView) of the focused grid row; -1 when none.</summary>
    Public Property CurrentRowIndex As Integer
        Get
            ' Row handles are positions in the view after sorting or grouping;
            ' GetDataSourceRowIndex maps a handle back to its DataView position. For example, in
            ' 10 rows sorted descending, the top row is data row 9. A negative handle, meaning no
            ' focus or a group row, gives -1.
            If View Is Nothing OrElse View.FocusedRowHandle < 0 Then Return -1
            Return View.GetDataSourceRowIndex(View.FocusedRowHandle)
        End Get
        Set(ByVal Value As Integer)
            If View Is Nothing Then Exit Property
            ' The reverse mapping, so callers pass data row indexes rather than on-screen
            ' positions.
            View.FocusedRowHandle = View.GetRowHandle(Value)
        End Set
    End Property

    Public Property CurrentCell As DataGridCell
        Get
            Dim iColumn As Integer = 0
            ' The index counts every view column, hidden ones included, matching the numbering of
            ' Item and ColIndex. It is 0 when no column is focused.
            If View IsNot Nothing AndAlso View.FocusedColumn IsNot Nothing Then iColumn = View.Columns.IndexOf(View.FocusedColumn)
            Return New DataGridCell(CurrentRowIndex, iColumn)
        End Get
        Set(ByVal Value As DataGridCell)
            If Value Is Nothing OrElse View Is Nothing Then Exit Property
            ' A negative row or an out-of-range column leaves that part of the focus unchanged.
            If Value.RowNumber >= 0 Then CurrentRowIndex = Value.RowNumber
            If Value.ColumnNumber >= 0 AndAlso Value.ColumnNumber < View.Columns.Count Then View.FocusedColumn = View.Columns(Value.ColumnNumber)
        End Set
    End Property

    ''' <summary>The value of a data row in a grid column (by its index among the grid's columns).</summary>
    Default Public Property Item(ByVal iRow As Integer, ByVal iColumn As Integer) As Object
        Get
            ' The column index is turned into a field name and the value is read from the
            ' DataRowView. For example, if ColIndex("Qty") is 2, Item(r, 2) reads Qty of data row
            ' r whatever the grid's sort.
            Return Rows()(iRow)(FieldOf(iColumn))
        End Get
        Set(ByVal Value As Object)
            ' Nothing is written as DBNull.Value. RefreshDataSource then redraws the grid with the
            ' changed value.
            Rows()(iRow)(FieldOf(iColumn)) = If(Value, DBNull.Value)
            MyBase.RefreshDataSource()
        End Set
    End Property

    Default Public Property Item(ByVal typCell As DataGridCell) As Object
        Get
            Return Item(typCell.RowNumber, typCell.ColumnNumber)
        End Get
        Set(ByVal Value As Object)
            Item(typCell.RowNumber, typCell.ColumnNumber) = Value
        End Set
    End Property

    Public ReadOnly Property Columns_Count As Integer
        Get
            ' Counts every view column, hidden ones included.
            Return If(View Is Nothing, 0, View.Columns.Count)
        End Get
    End Property

    ''' <summary>Focuses data row iRow.</summary>
    Public Overloads Sub [Select](ByVal iRow As Integer)
        CurrentRowIndex = iRow
    End Sub

    ''' <summary>The names of the context menu items added with AddNewMenu.</summary>
    Public ReadOnly Property MenuNames As List(Of String)
        Get
            Dim lstNames As New List(Of String)
            If _ctxMenu IsNot Nothing Then
                For Each tsiItem As ToolStripItem In _ctxMenu.Items
                    ' Separators are skipped; hidden items are still listed.
                    If TypeOf tsiItem Is ToolStripMenuItem Then lstNames.Add(tsiItem.Name)
                Next
            End If
            Return lstNames
        End Get
    End Property

    ''' <summary>Shows or hides the context menu item sName.</summary>
    Public Sub SetMenuVisible(ByVal sName As String, ByVal bVisible As Boolean)
        If _ctxMenu Is Nothing Then Exit Sub
        For Each tsiItem As ToolStripItem In _ctxMenu.Items
            ' Names are compared ignoring case; every item with the name changes, and an unknown
            ' name changes nothing.
            If String.Equals(tsiItem.Name, sName, StringComparison.OrdinalIgnoreCase) Then tsiItem.Visible = bVisible
        Next
    End Sub

    ''' <summary>The index among the grid's columns of the column showing sFieldName; -1 when none.</summary>
    Public Function ColIndex(ByVal sFieldName As String) As Integer
        If View Is Nothing Then Return -1
        For i As Integer = 0 To View.Columns.Count - 1
            ' Returns the first column whose FieldName matches, ignoring case. Hidden columns
            ' count, so the result can be passed to Item.
            If String.Equals(View.Columns(i).FieldName, sFieldName, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Reads the grid's configuration sGridName: its query from [SQL_Statements] and, when
    ''' AutoFillGridColumnInfo is set or no columns were given, its columns from [GridInfo].
    ''' With no connector the columns set by the screen are used as they are.
    ''' </summary>
    Public Sub InitialiseGrid(ByVal sGridName As String, ByVal dbcConnector As Object, ByVal chlHandler As CentralHandlerLibrary.IHandler)
        Try
            ' Stored before any reading, so ReportError and RefreshData can use them even if a
            ' query below fails.
            _sGridName = sGridName
            _oConnector = dbcConnector
            _chlHandler = chlHandler

            If dbcConnector IsNot Nothing Then
                Dim dtbSQL As DataTable = AdvancedTextBox.clsGeneral.GetDataTable(dbcConnector, "SELECT [SQL_Statement], [Order_By] FROM [SQL_Statements] WHERE [Name] = @Name", "@Name", sGridName)
                ' Only the first matching row is used; with no match, the current SQL_Statement
                ' and Order_By are kept.
                If dtbSQL.Rows.Count > 0 Then
                    SQL_Statement = dtbSQL.Rows(0)("SQL_Statement").ToString
                    Order_By = dtbSQL.Rows(0)("Order_By").ToString
                End If

                If AutoFillGridColumnInfo OrElse GridColumnInfo Is Nothing Then
                    Dim dtbColumns As DataTable = AdvancedTextBox.clsGeneral.GetDataTable(dbcConnector, "SELECT [DBFieldName], [HeaderText], [Format], [Position], [ColWidth], [Alignment], [ReadonlyFlag] FROM [GridInfo] WHERE [Name] = @Name ORDER BY [Position]", "@Name", sGridName)
                    Dim lstColumns As New List(Of LANTAVIA.Entities.TB_GridColumnInfoType)
                    For Each drwColumn As DataRow In dtbColumns.Rows
                        Dim typColumn As New LANTAVIA.Entities.TB_GridColumnInfoType
                        typColumn.Name = sGridName
                        typColumn.DBFieldName = drwColumn("DBFieldName").ToString
                        typColumn.HeaderText = drwColumn("HeaderText").ToString
                        typColumn.Format = drwColumn("Format").ToString
                        ' Val turns empty or non-numeric text into 0 rather than throwing. A
                        ' ColWidth of 0 marks the column hidden, and any nonzero ReadonlyFlag
                        ' means Yes, so "1" gives Yes and "" gives No.
                        typColumn.Position = CInt(Val(drwColumn("Position").ToString))
                        typColumn.ColWidth = CInt(Val(drwColumn("ColWidth").ToString))
                        typColumn.Alignment = CType(CInt(Val(drwColumn("Alignment").ToString)), LANTAVIA.Enums.HorizontalAlignment)
                        typColumn.Visible = typColumn.ColWidth > 0
                        typColumn.ReadonlyFlag = If(CInt(Val(drwColumn("ReadonlyFlag").ToString)) <> 0, LANTAVIA.Enums.YesNoType.Yes, LANTAVIA.Enums.YesNoType.No)
                        lstColumns.Add(typColumn)
                    Next
                    ' When [GridInfo] has no rows this is an empty array, and ApplyColumns then
                    ' keeps the view's existing columns.
                    GridColumnInfo = lstColumns.ToArray
                End If
            End If

            ' Runs in every case, so columns set by the screen are laid out even without a
            ' connector.
            ApplyColumns()
            HookView()
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the grid's query with its SQL variables in place and shows the rows. With
    ''' bKeepPosition the focused row stays where it was.
    ''' </summary>
    Public Sub RefreshData(Optional ByVal bKeepPosition As Boolean = True)
        Try
            ' Does nothing until InitialiseGrid has stored a connector and a statement exists.
            If _oConnector Is Nothing OrElse SQL_Statement = "" Then Exit Sub
            ' Taken before rebinding, because the new binding sets the focus afresh.
            Dim iOldRow As Integer = CurrentRowIndex
            Dim sSQL As String = GetQuery()

            Dim dteStart As DateTime = DateTime.Now
            Dim dtsRows As DataSet = _oConnector.GetDataSet(sSQL)
            ' Wall-clock seconds spent in GetDataSet alone, for example 1.25; building the query
            ' and binding are not counted.
            GetDataTime = CDec((DateTime.Now - dteStart).TotalSeconds)
            ' A missing or empty DataSet counts as failure. The connector is asked for its error,
            ' any exception from asking is ignored, and with no error the old rows stay without
            ' any message.
            If dtsRows Is Nothing OrElse dtsRows.Tables.Count = 0 Then
                Dim exError As Exception = Nothing
                Try
                    exError = _oConnector.GetErrorException()
                Catch
                End Try
                If exError IsNot Nothing Then ReportError(exError)
                Exit Sub
            End If

            ' Goes through the DataSource setter, so the columns are rebuilt and the view is
            ' hooked.
            Me.DataSource = dtsRows.Tables(0).DefaultView
            ' The old index is restored only if it still exists. For example, old row 12 with 10
            ' new rows leaves the focus where binding put it.
            If bKeepPosition AndAlso iOldRow >= 0 AndAlso iOldRow < Rows_Count Then CurrentRowIndex = iOldRow
            If ShowTopRow > 0 AndAlso View IsNot Nothing Then View.TopRowIndex = CInt(ShowTopRow)
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    ''' <summary>SQL_Statement with its markers replaced, filtered by the QueryObject's condition and ordered.</summary>
    Public Function GetQuery() As String
        ' The QueryObject goes first: it may fill SQL variables (such as %GenerateWhere%) itself
        Dim sWhere As String = ""
        Dim qryObject As iQueryGeneration = TryCast(QueryObject, iQueryGeneration)
        ' The QueryObject is called before substitution, so SQL variables it sets take effect in
        ' this same query.
        If qryObject IsNot Nothing Then sWhere = If(qryObject.Generate_Where(), "").Trim
        ' A leading "WHERE " is stripped, ignoring case, because the wrapper below adds its own:
        ' "WHERE Qty > 0" becomes "Qty > 0".
        If sWhere.StartsWith("WHERE ", StringComparison.OrdinalIgnoreCase) Then sWhere = sWhere.Substring(6)

        Dim sSQL As String = SQL_Statement
        For Each kvpVariable As KeyValuePair(Of String, String) In _dicSQLVariables
            sSQL = ReplaceText(sSQL, kvpVariable.Key, If(kvpVariable.Value, ""))
        Next
        ' Markers without a value are left out
        sSQL = System.Text.RegularExpressions.Regex.Replace(sSQL, "%[A-Za-z_][A-Za-z0-9_]*%", "")

        ' Wrapping the query as a derived table makes the condition refer to its output columns.
        ' For example, "SELECT a FROM t" with "a > 1" becomes "SELECT * FROM (SELECT a FROM t) AS
        ' [GridRows] WHERE a > 1", with ORDER BY added outside.
        If sWhere <> "" Then sSQL = "SELECT * FROM (" & sSQL & ") AS [GridRows] WHERE " & sWhere
        If Order_By <> "" Then sSQL &= " ORDER BY " & Order_By
        Return sSQL
    End Function

    ''' <summary>The table styles of the grid; adding or removing one lays the columns out again.</summary>
    Public Class GridTableStylesCollection
        Inherits System.Collections.ObjectModel.Collection(Of clsXtraDBGridTableStyle)

        Private ReadOnly _grdOwner As XtraDBGrid

        Friend Sub New(ByVal grdOwner As XtraDBGrid)
            _grdOwner = grdOwner
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As clsXtraDBGridTableStyle)
            MyBase.InsertItem(index, item)
            ' Adding a style through Add or Insert lays the columns out again at once.
            _grdOwner.ApplyColumns()
        End Sub

        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            MyBase.RemoveItem(index)
            _grdOwner.ApplyColumns()
        End Sub
    End Class

    ''' <summary>Lays the view's columns out again from TableStyles or GridColumnInfo.</summary>
    Public Sub ReApplyGridColumnStyles()
        ' Needed after changing a style's GridColumnStyles list, which does not notify the grid.
        ApplyColumns()
    End Sub

    ''' <summary>
    ''' Rows whose ColourField holds sValue are drawn in sColour (a colour name or "RGB(r,g,b)");
    ''' ColourCache keeps the colour of each value.
    ''' </summary>
    Public Sub SetColourValues(ByVal sValue As String, ByVal sColour As String)
        ' Recreated if a caller has set it to Nothing.
        If ColourCache Is Nothing Then ColourCache = New Dictionary(Of String, Color)
        ' Nothing is stored under "", which matches rows whose ColourField is DBNull, since its
        ' text is empty. An existing entry is overwritten, and an unrecognised colour is stored as
        ' Color.Empty.
        ColourCache(If(sValue, "")) = ColourOf(sColour)
        ' Refreshing the view redraws its rows, so View_RowStyle applies the new colour.
        If View IsNot Nothing AndAlso MyBase.DataSource IsNot Nothing Then View.RefreshData()
    End Sub

    ''' <summary>The colour named by sColour: "RGB(r,g,b)" or a known colour name (empty when neither).</summary>
    Private Shared Function ColourOf(ByVal sColour As String) As Color
        sColour = If(sColour, "").Trim
        If sColour.StartsWith("RGB(", StringComparison.OrdinalIgnoreCase) Then
            ' "RGB(255, 0, 0)" splits into "255", " 0" and " 0"; Val skips the spaces and gives
            ' red. Any count other than three gives Color.Empty, and components outside 0 to 255
            ' make FromArgb throw.
            Dim sParts() As String = sColour.Substring(4).TrimEnd(")"c).Split(","c)
            If sParts.Length = 3 Then Return Color.FromArgb(CInt(Val(sParts(0))), CInt(Val(sParts(1))), CInt(Val(sParts(2))))
            Return Color.Empty
        End If
        Dim clrNamed As Color = Color.FromName(sColour)
        ' FromName returns a colour for any text, so IsKnownColor decides: "Red" is kept, while an
        ' unknown name gives Color.Empty.
        Return If(clrNamed.IsKnownColor, clrNamed, Color.Empty)
    End Function

    ''' <summary>
    ''' Adds an item to the grid's context menu that calls hndClick. The item is only enabled when
    ''' the user holds the permission sMenuName (when a handler is known).
    ''' </summary>
    Public Sub AddNewMenu(ByVal sCaption As String, ByVal sName As String, ByVal sMenuName As String, ByVal bVisible As Boolean, ByVal hndClick As DevExpress.XtraBars.ItemClickEventHandler, ByVal bBeginGroup As Boolean, ByVal sShortcut As String, ByVal bChecked As Boolean)
        Try
            If _ctxMenu Is Nothing Then
                _ctxMenu = New ContextMenuStrip
                ' The menu is created on the first call and becomes the grid's ContextMenuStrip.
                Me.ContextMenuStrip = _ctxMenu
            End If
            ' A separator is added only when items already exist, so the menu never starts with
            ' one.
            If bBeginGroup AndAlso _ctxMenu.Items.Count > 0 Then _ctxMenu.Items.Add(New ToolStripSeparator)
            Dim mnuItem As New ToolStripMenuItem(sCaption)
            mnuItem.Name = sName
            mnuItem.Visible = bVisible
            mnuItem.Checked = bChecked
            ' KeysConverter parses text such as "Ctrl+D". Text it cannot parse throws, the error
            ' is reported, and the item is not added.
            If sShortcut <> "" Then mnuItem.ShortcutKeys = CType(New KeysConverter().ConvertFromString(sShortcut), Keys)
            ' SecurityObject.Permission is called late-bound. The item stays enabled when the menu
            ' name is empty, there is no handler, or there is no security object.
            If sMenuName <> "" AndAlso _chlHandler IsNot Nothing Then
                Dim oHandler As Object = _chlHandler
                If oHandler.SecurityObject IsNot Nothing Then mnuItem.Enabled = CBool(oHandler.SecurityObject.Permission(sMenuName))
            End If
            ' A ToolStripMenuItem raises no DevExpress ItemClickEventArgs, so the handler gets the
            ' grid as sender and Nothing as its arguments.
            AddHandler mnuItem.Click, Sub(sender As Object, e As EventArgs) hndClick.Invoke(Me, Nothing)
            _ctxMenu.Items.Add(mnuItem)
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    Private ReadOnly Property View As GridView
        Get
            ' Any GridView is accepted, not only an XtraDBGridView.
            Return TryCast(MyBase.MainView, GridView)
        End Get
    End Property

    Private Function Rows() As DataView
        Dim oSource As Object = MyBase.DataSource
        If TypeOf oSource Is DataTable Then Return DirectCast(oSource, DataTable).DefaultView
        ' Nothing when unbound or bound to any other kind of source.
        Return TryCast(oSource, DataView)
    End Function

    Private Function FieldOf(ByVal iColumn As Integer) As String
        If View IsNot Nothing AndAlso iColumn >= 0 AndAlso iColumn < View.Columns.Count Then Return View.Columns(iColumn).FieldName
        ' With no view, or an index outside the view's columns, the table's column at that
        ' position is used; with no view columns, index 3 reads the table's fourth column.
        Return Rows().Table.Columns(iColumn).ColumnName
    End Function

    ''' <summary>Builds the view's columns from TableStyles (first) or GridColumnInfo.</summary>
    Friend Sub ApplyColumns()
        Dim gdvView As GridView = View
        If gdvView Is Nothing Then Exit Sub

        ' TableStyles take precedence over GridColumnInfo, and only the first style is read.
        If TableStyles.Count > 0 Then
            gdvView.Columns.Clear()
            For Each colStyle As DataGridColumnStyle In TableStyles(0).GridColumnStyles
                Dim colGrid As DevExpress.XtraGrid.Columns.GridColumn = gdvView.Columns.AddVisible(colStyle.MappingName, colStyle.HeaderText)
                colGrid.Width = colStyle.Width
                ' A width of 0 hides the column; the style's default width is 75.
                colGrid.Visible = colStyle.Width > 0
                colGrid.OptionsColumn.ReadOnly = colStyle.ReadOnly
                colGrid.AppearanceCell.TextOptions.HAlignment = HorzOf(colStyle.Alignment)
                Dim colText As DataGridTextBoxColumn = TryCast(colStyle, DataGridTextBoxColumn)
                If colText IsNot Nothing AndAlso colText.Format <> "" Then
                    colGrid.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
                    colGrid.DisplayFormat.FormatString = colText.Format
                End If
            Next
            ' Sorting needs both the grid's AllowSorting and the style's.
            gdvView.OptionsCustomization.AllowSort = _bAllowSorting AndAlso TableStyles(0).AllowSorting
            gdvView.OptionsView.ShowIndicator = TableStyles(0).RowHeadersVisible
        ElseIf GridColumnInfo IsNot Nothing AndAlso GridColumnInfo.Length > 0 Then
            gdvView.Columns.Clear()
            For Each typColumn As LANTAVIA.Entities.TB_GridColumnInfoType In GridColumnInfo
                ' Empty array slots are skipped.
                If typColumn Is Nothing Then Continue For
                Dim colGrid As DevExpress.XtraGrid.Columns.GridColumn = gdvView.Columns.AddVisible(typColumn.DBFieldName, typColumn.HeaderText)
                colGrid.Width = typColumn.ColWidth
                ' A column shows only when it is marked Visible and has a positive width.
                colGrid.Visible = typColumn.Visible AndAlso typColumn.ColWidth > 0
                colGrid.OptionsColumn.ReadOnly = (typColumn.ReadonlyFlag = LANTAVIA.Enums.YesNoType.Yes)
                colGrid.AppearanceCell.TextOptions.HAlignment = HorzOf(CType(CInt(typColumn.Alignment), HorizontalAlignment))
                If typColumn.Format <> "" Then
                    colGrid.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
                    ' Format names one of the language's formats (such as "DecimalTwo") or is a format string itself.
                    colGrid.DisplayFormat.FormatString = If(CStr(_chlHandler?.Language?.Formats?(typColumn.Format)), typColumn.Format)
                End If
            Next
        End If

        ' Runs after either branch, so the grid's own AllowSorting always limits the view.
        gdvView.OptionsCustomization.AllowSort = gdvView.OptionsCustomization.AllowSort AndAlso _bAllowSorting
        ' Reapplies the kept settings, because a column rebuild or a new view would otherwise lose
        ' them.
        gdvView.OptionsSelection.EnableAppearanceFocusedCell = Not _bSelectFullRow
        If _bReadOnly Then gdvView.OptionsBehavior.Editable = False
        gdvView.Appearance.HeaderPanel.ForeColor = _clrHeaderForeColor
    End Sub

    Private Shared Function HorzOf(ByVal eAlign As HorizontalAlignment) As DevExpress.Utils.HorzAlignment
        Select Case eAlign
            Case HorizontalAlignment.Right : Return DevExpress.Utils.HorzAlignment.Far
            Case HorizontalAlignment.Center : Return DevExpress.Utils.HorzAlignment.Center
            ' Left, and any value not listed, maps to Near.
            Case Else : Return DevExpress.Utils.HorzAlignment.Near
        End Select
    End Function

    ''' <summary>Hooks the view's focus changes (CurrentCellChanged) and row colours once per view.</summary>
    Private Sub HookView()
        Dim gdvView As GridView = View
        ' Returns early for a view already hooked, so repeated calls from DataSource and
        ' InitialiseGrid never double the handlers.
        If gdvView Is Nothing OrElse gdvView Is _gdvHooked Then Exit Sub
        If _gdvHooked IsNot Nothing Then
            ' Detaches from the previous view so it raises no more events for this grid.
            RemoveHandler _gdvHooked.FocusedRowChanged, AddressOf View_FocusChanged
            RemoveHandler _gdvHooked.FocusedColumnChanged, AddressOf View_FocusChanged
            RemoveHandler _gdvHooked.RowStyle, AddressOf View_RowStyle
        End If
        _gdvHooked = gdvView
        AddHandler gdvView.FocusedRowChanged, AddressOf View_FocusChanged
        AddHandler gdvView.FocusedColumnChanged, AddressOf View_FocusChanged
        AddHandler gdvView.RowStyle, AddressOf View_RowStyle
    End Sub

    Private Sub View_FocusChanged(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent CurrentCellChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub View_RowStyle(ByVal sender As Object, ByVal e As RowStyleEventArgs)
        ' Negative handles belong to group and other non-data rows, which keep their default
        ' appearance.
        If Not ColourRows OrElse ColourField = "" OrElse ColourCache Is Nothing OrElse e.RowHandle < 0 Then Exit Sub
        Dim dtvRows As DataView = Rows()
        If dtvRows Is Nothing OrElse Not dtvRows.Table.Columns.Contains(ColourField) Then Exit Sub
        Dim iRow As Integer = View.GetDataSourceRowIndex(e.RowHandle)
        ' Guards against handles whose data index falls outside the current DataView.
        If iRow < 0 OrElse iRow >= dtvRows.Count Then Exit Sub
        Dim clrRow As Color
        ' A value with no entry keeps the default colour; with the default dictionary the lookup
        ' is case-sensitive.
        If ColourCache.TryGetValue(dtvRows(iRow)(ColourField).ToString, clrRow) Then
            e.Appearance.BackColor = clrRow
        End If
    End Sub

    ''' <summary>Tab leaves the grid for NextControl, Shift+Tab for PreviousControl.</summary>
    Private Sub XtraDBGrid_ProcessGridKey(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.ProcessGridKey
        If e.Handled Then Exit Sub
        ' Only plain Tab and Shift+Tab are taken, and only when a target control is set; otherwise
        ' the grid handles the key itself.
        If e.KeyData = Keys.Tab AndAlso NextControl IsNot Nothing Then
            NextControl.Focus()
            e.Handled = True
        ElseIf e.KeyData = (Keys.Shift Or Keys.Tab) AndAlso PreviousControl IsNot Nothing Then
            PreviousControl.Focus()
            e.Handled = True
        End If
    End Sub

    Private Shared Function ReplaceText(ByVal sText As String, ByVal sOld As String, ByVal sNew As String) As String
        ' Regex.Escape makes the marker literal, and "$" is doubled so replacement text such as
        ' "$1" is inserted as written. Every occurrence is replaced, ignoring case.
        Return System.Text.RegularExpressions.Regex.Replace(sText, System.Text.RegularExpressions.Regex.Escape(sOld), sNew.Replace("$", "$$"), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    Private Sub ReportError(ByVal ex As Exception)
        If _chlHandler IsNot Nothing Then
            ' With a handler, the error is reported in critical style and the calling method
            ' carries on after its Catch.
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Else
            ' Without a handler, the exception reaches the caller of InitialiseGrid, RefreshData,
            ' AddNewMenu or GetQuery's callers.
            Throw ex
        End If
    End Sub

End Class
