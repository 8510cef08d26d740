' Stand-in for DevExpress on plain Windows Forms: DevExpress.XtraTreeList. TreeList shows its nodes in a TreeView
' (each TreeListNode keeps one TreeNode; the text is the node's value in the first visible column, the others follow it).
' Only the members the project calls are here.
Imports DevExpress.Utils
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes

Namespace DevExpress.XtraTreeList

    Public Enum HitInfoType
        None = 0
        Empty = 1
        Column = 2
        ColumnEdge = 3
        Button = 4
        Cell = 5
        RowIndicator = 6
        Row = 7
        StateImage = 8
        SelectImage = 9
        Check = 10
        RowIndent = 11
        RowPreview = 12
        NodeCheckBox = 13
    End Enum

    Public Enum DefaultNodeCheckBoxStyle
        [Default] = 0
        Check = 1
        Radio = 2
    End Enum

    Public Enum NodeCheckBoxStyle
        [Default] = 0
        Check = 1
        Radio = 2
        None = 3
    End Enum

    Public Class TreeListHitInfo
        Public Property HitInfoType As HitInfoType = HitInfoType.None
        Public Property Node As TreeListNode
        Public Property Column As TreeListColumn
        Friend Property MousePoint As Point
        Public ReadOnly Property InRowCell As Boolean
            Get
                Return HitInfoType = HitInfoType.Cell
            End Get
        End Property
    End Class

    Public Class NodeEventArgs
        Inherits EventArgs
        Public Sub New(ByVal oNode As TreeListNode)
            Node = oNode
        End Sub
        Public ReadOnly Property Node As TreeListNode
    End Class
    Public Delegate Sub NodeEventHandler(ByVal sender As Object, ByVal e As NodeEventArgs)

    Public Class FocusedNodeChangedEventArgs
        Inherits NodeEventArgs
        Public Sub New(ByVal oOld As TreeListNode, ByVal oNode As TreeListNode)
            ' The old node passed in is dropped, so handlers get no OldNode in this stub, unlike
            ' the DevExpress arguments, which carry both the previous and the new focused node.
            MyBase.New(oNode)
        End Sub
    End Class
    Public Delegate Sub FocusedNodeChangedEventHandler(ByVal sender As Object, ByVal e As FocusedNodeChangedEventArgs)

    Friend Class CheckNodeEventArgs
        Inherits NodeEventArgs
        Public Sub New(ByVal oNode As TreeListNode, ByVal ePrev As CheckState, ByVal eState As CheckState)
            MyBase.New(oNode)
            PrevState = ePrev : State = eState
        End Sub
        Friend ReadOnly Property PrevState As CheckState
        Public Property State As CheckState
        Friend Property CanCheck As Boolean = True
    End Class

    Public Class BeforeExpandEventArgs
        Inherits NodeEventArgs
        Public Sub New(ByVal oNode As TreeListNode)
            MyBase.New(oNode)
        End Sub
        Public Property CanExpand As Boolean = True
    End Class
    Public Delegate Sub BeforeExpandEventHandler(ByVal sender As Object, ByVal e As BeforeExpandEventArgs)

    Public Class GetCustomNodeCellStyleEventArgs
        Inherits NodeEventArgs
        Public Sub New(ByVal oNode As TreeListNode, ByVal oColumn As TreeListColumn, ByVal oAppearance As AppearanceObject)
            MyBase.New(oNode)
            Column = oColumn : Appearance = oAppearance
        End Sub
        Public ReadOnly Property Column As TreeListColumn
        Public ReadOnly Property Appearance As AppearanceObject
    End Class
    Public Delegate Sub GetCustomNodeCellStyleEventHandler(ByVal sender As Object, ByVal e As GetCustomNodeCellStyleEventArgs)

    Public Class CellValueChangedEventArgs
        Inherits NodeEventArgs
        Public Sub New(ByVal oNode As TreeListNode, ByVal oColumn As TreeListColumn, ByVal oValue As Object)
            MyBase.New(oNode)
            Column = oColumn : Value = oValue
        End Sub
        Public ReadOnly Property Column As TreeListColumn
        Public ReadOnly Property Value As Object
    End Class
    Public Delegate Sub CellValueChangedEventHandler(ByVal sender As Object, ByVal e As CellValueChangedEventArgs)

    ''' <summary>
    ''' Of these view options, only ShowCheckBoxes and CheckBoxStyle change anything, through
    ''' ApplyOptions. ShowColumns, ShowIndicator and ShowFilterPanelMode are stored and never read,
    ''' whereas a real TreeList hides its column headers or row indicator when those flags are
    ''' False.
    ''' </summary>
    Public Class TreeListOptionsView
        Friend Owner As TreeList
        Private _showCheckBoxes As Boolean
        Private _checkStyle As DefaultNodeCheckBoxStyle
        Public Property ShowCheckBoxes As Boolean
            Get
                Return _showCheckBoxes
            End Get
            Set(value As Boolean)
                _showCheckBoxes = value : Owner?.ApplyOptions()
            End Set
        End Property
        Public Property CheckBoxStyle As DefaultNodeCheckBoxStyle
            Get
                Return _checkStyle
            End Get
            Set(value As DefaultNodeCheckBoxStyle)
                _checkStyle = value : Owner?.ApplyOptions()
            End Set
        End Property
        Public Property RootCheckBoxStyle As NodeCheckBoxStyle
        Public Property ShowColumns As Boolean = True
        Public Property ShowIndicator As Boolean = True
        Public Property ShowFilterPanelMode As Integer
    End Class

    Public Class TreeListOptionsBehavior
        Friend Owner As TreeList
        Private _editable As Boolean = True
        Public Property Editable As Boolean
            Get
                Return _editable
            End Get
            Set(value As Boolean)
                _editable = value : Owner?.ApplyOptions()
            End Set
        End Property
        Friend Property AllowRecursiveNodeChecking As Boolean
        Public Property [ReadOnly] As Boolean
        Friend Property AutoPopulateColumns As Boolean = True
        Public Property AllowQuickHideColumns As Boolean = True
    End Class

    ''' <summary>
    ''' MultiSelect and the other selection flags are stored and never read here, so at most one
    ''' node is ever selected, unlike a real TreeList, which lets the user select several nodes when
    ''' MultiSelect is True.
    ''' </summary>
    Public Class TreeListOptionsSelection
        Public Property MultiSelect As Boolean
        Public Property EnableAppearanceFocusedCell As Boolean = True
        Public Property EnableAppearanceFocusedRow As Boolean = True
        Public Property MultiSelectMode As Integer
    End Class

    Public Class TreeListOptionsMenu
        Public Property ShowExpandCollapseItems As Boolean = True
    End Class

    Public Class TreeListOptionsCustomization
        Public Property AllowFilter As Boolean = True
        Public Property AllowSort As Boolean = True
        Public Property AllowColumnMoving As Boolean = True
        Public Property AllowColumnResizing As Boolean = True
        Public Property AllowQuickHideColumns As Boolean = True
    End Class

    Public Class TreeListAppearanceCollection
        Public ReadOnly Property Row As New AppearanceObject
        Public ReadOnly Property SelectedRow As New AppearanceObject
        Public ReadOnly Property HeaderPanel As New AppearanceObject
        Public ReadOnly Property Empty As New AppearanceObject
    End Class

    ''' <summary>A TreeView that does not toggle a node's check box itself (the TreeList does, with its events).</summary>
    Friend Class InnerTree
        Inherits TreeView
        Friend Owner As TreeList
    End Class

    ''' <summary>A tree of nodes with column values, shown in a TreeView.</summary>
    Public Class TreeList
        Inherits UserControl
        Implements ISupportInitialize

        Friend ReadOnly Tree As New InnerTree
        Private ReadOnly _columns As TreeListColumnCollection
        Private ReadOnly _nodes As TreeListNodes
        Private ReadOnly _optionsView As New TreeListOptionsView
        Private ReadOnly _optionsBehavior As New TreeListOptionsBehavior
        Private _focused As TreeListNode
        Private _nextId As Integer
        Private _update As Integer
        Private _syncing As Integer
        Private _stateImages As Object
        Private _selectImages As Object
        Private _dataSource As Object

        Public Event FocusedNodeChanged As FocusedNodeChangedEventHandler
        Public Event AfterCheckNode As NodeEventHandler
        Public Event BeforeExpand As BeforeExpandEventHandler
        Public Event NodeCellStyle As GetCustomNodeCellStyleEventHandler
        Public Event CellValueChanged As CellValueChangedEventHandler

        Public Sub New()
            _columns = New TreeListColumnCollection(Me)
            _nodes = New TreeListNodes(Me, Nothing)
            _optionsView.Owner = Me
            _optionsBehavior.Owner = Me
            Tree.Owner = Me
            Tree.Dock = DockStyle.Fill
            Tree.HideSelection = False
            Tree.FullRowSelect = True
            Tree.BorderStyle = BorderStyle.None
            BorderStyle = BorderStyle.FixedSingle
            Controls.Add(Tree)
            AddHandler Tree.AfterSelect, AddressOf Tree_AfterSelect
            AddHandler Tree.BeforeCheck, AddressOf Tree_BeforeCheck
            AddHandler Tree.AfterCheck, AddressOf Tree_AfterCheck
            AddHandler Tree.BeforeExpand, Sub(s, e)
                                              If _syncing > 0 Then Exit Sub
                                              Dim be As New BeforeExpandEventArgs(NodeOf(e.Node))
                                              RaiseEvent BeforeExpand(Me, be)
                                              e.Cancel = Not be.CanExpand
                                          End Sub
            AddHandler Tree.NodeMouseClick, Sub(s, e)
                                                If e.Button = MouseButtons.Right Then Tree.SelectedNode = e.Node
                                            End Sub
            AddHandler Tree.KeyDown, Sub(s, e) OnKeyDown(e)
            AddHandler Tree.KeyUp, Sub(s, e) OnKeyUp(e)
            AddHandler Tree.KeyPress, Sub(s, e) OnKeyPress(e)
            AddHandler Tree.Click, Sub(s, e) OnClick(e)
            AddHandler Tree.DoubleClick, Sub(s, e) OnDoubleClick(e)
            AddHandler Tree.MouseDown, Sub(s, e) OnMouseDown(e)
            AddHandler Tree.MouseUp, Sub(s, e) OnMouseUp(e)
            AddHandler Tree.MouseMove, Sub(s, e) OnMouseMove(e)
            AddHandler Tree.MouseClick, Sub(s, e) OnMouseClick(e)
            AddHandler Tree.MouseDoubleClick, Sub(s, e) OnMouseDoubleClick(e)
            AddHandler Tree.DragEnter, Sub(s, e) OnDragEnter(e)
            AddHandler Tree.DragOver, Sub(s, e) OnDragOver(e)
            AddHandler Tree.DragDrop, Sub(s, e) OnDragDrop(e)
            AddHandler Tree.DragLeave, Sub(s, e) OnDragLeave(e)
            AddHandler Tree.ItemDrag, Sub(s, e) DoDragDrop(NodeOf(CType(e.Item, TreeNode)), DragDropEffects.Move Or DragDropEffects.Copy)
        End Sub

        Friend Function NodeOf(ByVal tn As TreeNode) As TreeListNode
            Return If(tn Is Nothing, Nothing, TryCast(tn.Tag, TreeListNode))
        End Function

#Region "properties"
        Public ReadOnly Property Columns As TreeListColumnCollection
            Get
                Return _columns
            End Get
        End Property
        Public ReadOnly Property Nodes As TreeListNodes
            Get
                Return _nodes
            End Get
        End Property
        Public ReadOnly Property OptionsView As TreeListOptionsView
            Get
                Return _optionsView
            End Get
        End Property
        Public ReadOnly Property OptionsBehavior As TreeListOptionsBehavior
            Get
                Return _optionsBehavior
            End Get
        End Property
        Public ReadOnly Property OptionsSelection As New TreeListOptionsSelection
        Public ReadOnly Property OptionsMenu As New TreeListOptionsMenu
        Public ReadOnly Property OptionsCustomization As New TreeListOptionsCustomization
        Public ReadOnly Property Appearance As New TreeListAppearanceCollection
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
        Friend Property KeyFieldName As String = "ID"
        Public Property ParentFieldName As String = "ParentID"
        ''' <summary>
        ''' RowHeight and ColumnPanelRowHeight are stored but never applied; rows keep the
        ''' TreeView's own item height, and there is no column panel at all.
        ''' </summary>
        Public Property RowHeight As Integer = -1
        Public Property ColumnPanelRowHeight As Integer = -1

        Public Property TreeLevelWidth As Integer
            Get
                Return Tree.Indent
            End Get
            Set(value As Integer)
                Try
                    Tree.Indent = Math.Max(value, 0)
                Catch
                End Try
            End Set
        End Property

        ''' <summary>Images shown before the nodes by StateImageIndex (an ImageCollection or an ImageList).</summary>
        Public Property StateImageList As Object
            Get
                Return _stateImages
            End Get
            Set(value As Object)
                _stateImages = value : ApplyImages()
            End Set
        End Property

        Private Shared Function AsImageList(ByVal o As Object) As ImageList
            If TypeOf o Is ImageCollection Then Return CType(o, ImageCollection).ImageList
            Return TryCast(o, ImageList)
        End Function

        Private Sub ApplyImages()
            Tree.ImageList = AsImageList(If(_selectImages, _stateImages))
            RefreshAll()
        End Sub

        Friend ReadOnly Property UsesStateImages As Boolean
            Get
                Return _selectImages Is Nothing AndAlso _stateImages IsNot Nothing
            End Get
        End Property

        ''' <summary>Nodes made from a DataTable with KeyFieldName and ParentFieldName.</summary>
        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(value As Object)
                _dataSource = value
                LoadFromDataSource()
            End Set
        End Property
        Public Property DataMember As String = ""

        Public Property FocusedNode As TreeListNode
            Get
                Return _focused
            End Get
            Set(value As TreeListNode)
                SetFocusedInternal(value)
                _syncing += 1
                Try
                    Tree.SelectedNode = If(value Is Nothing, Nothing, value.TreeNode)
                Finally
                    _syncing -= 1
                End Try
            End Set
        End Property

        Public Property FocusedColumn As TreeListColumn

        ''' <summary>
        ''' Holds the focused node only, or is empty; in DevExpress, Selection can hold many nodes
        ''' when MultiSelect is on.
        ''' </summary>
        Public ReadOnly Property Selection As List(Of TreeListNode)
            Get
                Return If(_focused Is Nothing, New List(Of TreeListNode), New List(Of TreeListNode) From {_focused})
            End Get
        End Property

#End Region

#Region "nodes"
        ''' <summary>Makes the node object; LANTAVIA's tree lists hand out their own node class here.</summary>
        Protected Overridable Function CreateNode(ByVal nodeID As Integer, ByVal owner As TreeListNodes, ByVal tag As Object) As TreeListNode
            Return New TreeListNode(nodeID, owner)
        End Function

        Friend Function NextId() As Integer
            _nextId += 1
            Return _nextId - 1
        End Function

        ''' <summary>Adds a node with the column values in nodeData (an array, or one value) under parentNode (Nothing = root).</summary>
        Public Function AppendNode(ByVal nodeData As Object, ByVal parentNode As TreeListNode) As TreeListNode
            Return AppendNode(nodeData, parentNode, Nothing)
        End Function
        Public Function AppendNode(ByVal nodeData As Object, ByVal parentNode As TreeListNode, ByVal tag As Object) As TreeListNode
            Dim owner = If(parentNode Is Nothing, _nodes, parentNode.Nodes)
            Dim n = CreateNode(NextId(), owner, tag)
            If tag IsNot Nothing Then n.Tag = tag
            n.SetData(nodeData)
            owner.AddNode(n)
            Return n
        End Function
        Public Function AppendNode(ByVal nodeData As Object, ByVal parentNodeId As Integer) As TreeListNode
            Return AppendNode(nodeData, If(parentNodeId < 0, Nothing, FindNodeByID(parentNodeId)))
        End Function

        Public Function GetNodeIndex(ByVal node As TreeListNode) As Integer
            If node Is Nothing OrElse node.Owner Is Nothing Then Return -1
            Return node.Owner.IndexOf(node)
        End Function
        ''' <summary>Moves the node to the index among its siblings.</summary>
        Public Sub SetNodeIndex(ByVal node As TreeListNode, ByVal index As Integer)
            If node Is Nothing OrElse node.Owner Is Nothing Then Exit Sub
            node.Owner.MoveTo(node, index)
        End Sub
        ''' <summary>Moves the node under another parent (Nothing = root).</summary>
        Public Function MoveNode(ByVal sourceNode As TreeListNode, ByVal destinationNode As TreeListNode) As Boolean
            If sourceNode Is Nothing Then Return False
            Dim p = destinationNode
            While p IsNot Nothing
                If p Is sourceNode Then Return False
                p = p.ParentNode
            End While
            Dim bFocused = sourceNode Is _focused
            sourceNode.Owner.Detach(sourceNode)
            Dim owner = If(destinationNode Is Nothing, _nodes, destinationNode.Nodes)
            owner.AddNode(sourceNode)
            If bFocused Then FocusedNode = sourceNode
            Return True
        End Function

        Friend Function GetAllNodes() As List(Of TreeListNode)
            Dim lst As New List(Of TreeListNode)
            AddAll(_nodes, lst)
            Return lst
        End Function
        Private Shared Sub AddAll(ByVal nodes As TreeListNodes, ByVal lst As List(Of TreeListNode))
            For Each n As TreeListNode In nodes
                lst.Add(n)
                AddAll(n.Nodes, lst)
            Next
        End Sub
        Public Function FindNode(ByVal match As Predicate(Of TreeListNode)) As TreeListNode
            Return GetAllNodes().FirstOrDefault(Function(n) match(n))
        End Function
        Friend Function FindNodeByID(ByVal id As Integer) As TreeListNode
            Return GetAllNodes().FirstOrDefault(Function(n) n.Id = id)
        End Function

        Public Sub ExpandAll()
            _syncing += 1
            Tree.ExpandAll()
            For Each n In GetAllNodes()
                n.ExpandedInternal = True
            Next
            _syncing -= 1
        End Sub
        Public Sub CollapseAll()
            _syncing += 1
            Tree.CollapseAll()
            For Each n In GetAllNodes()
                n.ExpandedInternal = False
            Next
            _syncing -= 1
        End Sub

        Friend Sub SetNodeCheckState(ByVal node As TreeListNode, ByVal eState As CheckState)
            If node IsNot Nothing Then node.CheckState = eState
        End Sub
        Friend Sub SetNodeCheckState(ByVal node As TreeListNode, ByVal eState As CheckState, ByVal bRecursive As Boolean)
            If node Is Nothing Then Exit Sub
            node.CheckState = eState
            If bRecursive Then
                For Each c As TreeListNode In node.Nodes
                    SetNodeCheckState(c, eState, True)
                Next
            End If
        End Sub

        ''' <summary>What lies under a point of the tree list.</summary>
        Public Function CalcHitInfo(ByVal pt As Point) As TreeListHitInfo
            Dim hi As New TreeListHitInfo With {.MousePoint = pt}
            Dim ht = Tree.HitTest(pt)
            hi.Node = NodeOf(ht.Node)
            ' The column is always the first visible one, whatever the point's x. A real TreeList
            ' reports the column under the point, since each column is a separate cell there.
            hi.Column = _columns.VisibleColumns.FirstOrDefault()
            Select Case ht.Location
                Case TreeViewHitTestLocations.Label, TreeViewHitTestLocations.RightOfLabel : hi.HitInfoType = HitInfoType.Cell
                Case TreeViewHitTestLocations.Image : hi.HitInfoType = If(UsesStateImages, HitInfoType.StateImage, HitInfoType.SelectImage)
                Case TreeViewHitTestLocations.StateImage : hi.HitInfoType = HitInfoType.Check
                Case TreeViewHitTestLocations.PlusMinus : hi.HitInfoType = HitInfoType.Button
                Case TreeViewHitTestLocations.Indent : hi.HitInfoType = HitInfoType.RowIndent
                Case Else : hi.HitInfoType = If(ht.Node Is Nothing, HitInfoType.Empty, HitInfoType.Row)
            End Select
            Return hi
        End Function

        Public Sub BeginUpdate()
            _update += 1
            Tree.BeginUpdate()
        End Sub
        Public Sub EndUpdate()
            _update = Math.Max(0, _update - 1)
            Tree.EndUpdate()
        End Sub
        Public Sub RefreshDataSource()
            LoadFromDataSource()
        End Sub
        ''' <summary>
        ''' ForceInitialize, CloseEditor, ShowEditor and BestFitColumns do nothing in this stub,
        ''' since there are no in-place editors and no column widths. In DevExpress they finish
        ''' initialization, close or open the cell editor, and size the columns to their content.
        ''' </summary>
        Public Sub ForceInitialize()
        End Sub
        Public Sub CloseEditor()
        End Sub
        Public Sub ShowEditor()
        End Sub
        Public Sub BestFitColumns()
        End Sub
        Friend Sub PopulateColumns()
        End Sub

        Friend Sub RefreshAll()
            For Each n In GetAllNodes()
                n.UpdateTreeNode()
            Next
        End Sub

        Friend Sub ApplyOptions()
            ' Radio style shows no boxes here unless ShowCheckBoxes is set, and then plain check
            ' boxes; a real TreeList draws radio buttons for it. RootCheckBoxStyle is never read.
            Tree.CheckBoxes = _optionsView.ShowCheckBoxes OrElse _optionsView.CheckBoxStyle = DefaultNodeCheckBoxStyle.Check
            Tree.LabelEdit = False
            RefreshAll()
        End Sub

        ''' <summary>
        ''' Copies the rows once, when DataSource is set or RefreshDataSource is called, so later
        ''' changes to the table are not seen until then, unlike the live binding of a real
        ''' TreeList. A source that is not a DataTable, DataSet or DataView is ignored and leaves
        ''' the nodes as they were, though DevExpress also binds lists.
        ''' </summary>
        Private Sub LoadFromDataSource()
            Dim ds = _dataSource
            If TypeOf ds Is DataSet AndAlso CType(ds, DataSet).Tables.Count > 0 Then ds = CType(ds, DataSet).Tables(0)
            If TypeOf ds Is DataView Then ds = CType(ds, DataView).ToTable()
            Dim dt = TryCast(ds, DataTable)
            If dt Is Nothing Then Exit Sub
            BeginUpdate()
            _nodes.Clear()
            If _columns.Count = 0 AndAlso _optionsBehavior.AutoPopulateColumns Then
                For Each c As DataColumn In dt.Columns
                    If c.ColumnName <> KeyFieldName AndAlso c.ColumnName <> ParentFieldName Then _columns.AddField(c.ColumnName).Visible = True
                Next
            End If
            Dim byKey As New Dictionary(Of String, TreeListNode)
            Dim pending As New List(Of Tuple(Of DataRow, TreeListNode))
            For Each dr As DataRow In dt.Rows
                Dim vals = _columns.Select(Function(c) If(dt.Columns.Contains(c.FieldName), dr(c.FieldName), Nothing)).ToArray()
                Dim n = CreateNode(NextId(), _nodes, dr)
                n.Tag = dr
                n.SetData(vals)
                If dt.Columns.Contains(KeyFieldName) Then byKey(Convert.ToString(dr(KeyFieldName))) = n
                pending.Add(Tuple.Create(dr, n))
            Next
            For Each p In pending
                Dim parent As TreeListNode = Nothing
                If dt.Columns.Contains(ParentFieldName) Then byKey.TryGetValue(Convert.ToString(p.Item1(ParentFieldName)), parent)
                If parent Is p.Item2 Then parent = Nothing
                Dim owner = If(parent Is Nothing, _nodes, parent.Nodes)
                p.Item2.Owner = owner
                owner.AddNode(p.Item2)
            Next
            EndUpdate()
        End Sub
#End Region

#Region "TreeView events"
        Private Sub SetFocusedInternal(ByVal node As TreeListNode)
            If node Is _focused Then Exit Sub
            Dim old = _focused
            _focused = node
            RaiseEvent FocusedNodeChanged(Me, New FocusedNodeChangedEventArgs(old, node))
        End Sub

        Friend Sub NodeRemoved(ByVal node As TreeListNode)
            If _focused Is Nothing Then Exit Sub
            Dim p = _focused
            While p IsNot Nothing
                If p Is node Then
                    SetFocusedInternal(NodeOf(Tree.SelectedNode))
                    Exit Sub
                End If
                p = p.ParentNode
            End While
        End Sub

        Private Sub Tree_AfterSelect(sender As Object, e As TreeViewEventArgs)
            If _syncing > 0 Then Exit Sub
            SetFocusedInternal(NodeOf(e.Node))
        End Sub

        Private Sub Tree_BeforeCheck(sender As Object, e As TreeViewCancelEventArgs)
            If _syncing > 0 Then Exit Sub
            Dim n = NodeOf(e.Node)
            If n Is Nothing Then Exit Sub
            If Not _optionsBehavior.Editable AndAlso Not n.AllowCheck Then e.Cancel = True : Exit Sub
            Dim eNew = If(n.CheckState = CheckState.Checked, CheckState.Unchecked, CheckState.Checked)
            ' No BeforeCheckNode event is raised, so CanCheck stays True and State stays the
            ' toggled value. In DevExpress, BeforeCheckNode handlers can cancel the check or
            ' change the new state.
            Dim ce As New CheckNodeEventArgs(n, n.CheckState, eNew)
            If Not ce.CanCheck Then e.Cancel = True : Exit Sub
            n.PendingState = ce.State
        End Sub

        Private Sub Tree_AfterCheck(sender As Object, e As TreeViewEventArgs)
            If _syncing > 0 Then Exit Sub
            Dim n = NodeOf(e.Node)
            If n Is Nothing Then Exit Sub
            n.SetCheckStateFromTree(If(n.PendingState.HasValue, n.PendingState.Value, If(e.Node.Checked, CheckState.Checked, CheckState.Unchecked)))
            n.PendingState = Nothing
            ' Only pushes the state down the whole branch. A real TreeList with recursive checking
            ' also updates the parents, making a parent Indeterminate when its children differ.
            If _optionsBehavior.AllowRecursiveNodeChecking Then
                For Each c In n.Nodes.Cast(Of TreeListNode)()
                    SetNodeCheckState(c, n.CheckState, True)
                Next
            End If
            RaiseEvent AfterCheckNode(Me, New NodeEventArgs(n))
        End Sub

        Friend Sub SyncTree(ByVal action As Action)
            _syncing += 1
            Try
                action()
            Finally
                _syncing -= 1
            End Try
        End Sub

        Friend Sub RaiseCellValueChanged(ByVal node As TreeListNode, ByVal col As TreeListColumn, ByVal v As Object)
            RaiseEvent CellValueChanged(Me, New CellValueChangedEventArgs(node, col, v))
        End Sub

        Friend Function GetNodeStyle(ByVal node As TreeListNode) As AppearanceObject
            Dim app As New AppearanceObject
            ' Raised once per node, with the first visible column, and only when the TreeNode is
            ' refreshed; DevExpress raises NodeCellStyle for each cell each time it paints. The
            ' resulting style colours the whole row here.
            RaiseEvent NodeCellStyle(Me, New GetCustomNodeCellStyleEventArgs(node, _columns.VisibleColumns.FirstOrDefault(), app))
            Return app
        End Function
#End Region

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            ApplyOptions()
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraTreeList.Columns

    Public Class TreeListOptionsColumn
        Public Property AllowEdit As Boolean = True
        Public Property [ReadOnly] As Boolean
        Friend Property AllowFocus As Boolean = True
        Public Property AllowSort As Boolean = True
        Public Property FixedWidth As Boolean
        Public Property ShowInCustomizationForm As Boolean = True
    End Class

    ''' <summary>A column of a tree list: its values are kept in each node.</summary>
    Public Class TreeListColumn
        Inherits Component
        Private _visible As Boolean
        Private _visibleIndex As Integer = -1
        Private _caption As String = ""
        Friend Owner As TreeList
        Public Property Name As String = ""
        Public Property FieldName As String = ""
        ''' <summary>
        ''' Width, MinWidth, SortOrder, Format, the two appearances and OptionsColumn are stored but
        ''' never read in this stub. A real column is drawn at its width, and the nodes are sorted
        ''' by its SortOrder.
        ''' </summary>
        Public Property Width As Integer = 100
        Public Property MinWidth As Integer = 20
        Public Property Tag As Object
        Public Property ColumnEdit As DevExpress.XtraEditors.Repository.RepositoryItem
        Public Property SortOrder As DevExpress.Data.ColumnSortOrder
        Public ReadOnly Property OptionsColumn As New TreeListOptionsColumn
        Public ReadOnly Property AppearanceCell As New AppearanceObject
        Public ReadOnly Property AppearanceHeader As New AppearanceObject
        Public ReadOnly Property Format As New FormatInfo
        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = If(value, "")
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                If _visible = value Then Exit Property
                _visible = value
                If value AndAlso _visibleIndex < 0 Then
                    _visibleIndex = If(Owner IsNot Nothing, Owner.Columns.Where(Function(c) c.Visible AndAlso c IsNot Me).Select(Function(c) c.VisibleIndex + 1).DefaultIfEmpty(0).Max(), 0)
                ElseIf Not value Then
                    _visibleIndex = -1
                End If
                Owner?.RefreshAll()
            End Set
        End Property
        Public Property VisibleIndex As Integer
            Get
                Return _visibleIndex
            End Get
            Set(value As Integer)
                _visibleIndex = value
                _visible = value >= 0
                Owner?.RefreshAll()
            End Set
        End Property
        Public ReadOnly Property AbsoluteIndex As Integer
            Get
                Return If(Owner Is Nothing, -1, Owner.Columns.IndexOf(Me))
            End Get
        End Property
        Public Sub BestFit()
        End Sub
        Friend Function GetCaption() As String
            Return If(_caption <> "", _caption, FieldName)
        End Function
    End Class

    Public Class TreeListColumnCollection
        Inherits ObjectModel.Collection(Of TreeListColumn)
        Private ReadOnly _owner As TreeList
        Public Sub New(ByVal owner As TreeList)
            _owner = owner
        End Sub
        Default Public Overloads ReadOnly Property Item(ByVal sFieldName As String) As TreeListColumn
            Get
                Return ColumnByFieldName(sFieldName)
            End Get
        End Property
        Public Function ColumnByFieldName(ByVal sFieldName As String) As TreeListColumn
            Return Me.FirstOrDefault(Function(c) String.Equals(c.FieldName, sFieldName, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Overloads Function Add() As TreeListColumn
            Dim c As New TreeListColumn
            Add(c)
            Return c
        End Function
        Public Function AddField(ByVal sFieldName As String) As TreeListColumn
            Dim c As New TreeListColumn With {.FieldName = sFieldName, .Caption = sFieldName, .Name = "col" & sFieldName}
            Add(c)
            Return c
        End Function
        Public Function AddVisible(ByVal sFieldName As String) As TreeListColumn
            Dim c = AddField(sFieldName)
            c.Visible = True
            Return c
        End Function
        Public Function AddVisible(ByVal sFieldName As String, ByVal sCaption As String) As TreeListColumn
            Dim c = AddVisible(sFieldName)
            c.Caption = sCaption
            Return c
        End Function
        Public Sub AddRange(ByVal cols As TreeListColumn())
            For Each c In cols
                Add(c)
            Next
        End Sub
        Public ReadOnly Property VisibleColumns As List(Of TreeListColumn)
            Get
                Return Me.Where(Function(c) c.Visible).OrderBy(Function(c) c.VisibleIndex).ToList()
            End Get
        End Property
        Protected Overrides Sub InsertItem(index As Integer, item As TreeListColumn)
            item.Owner = _owner
            MyBase.InsertItem(index, item)
            _owner.RefreshAll()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).Owner = Nothing
            MyBase.RemoveItem(index)
            _owner.RefreshAll()
        End Sub
        Protected Overrides Sub ClearItems()
            For Each c In Me
                c.Owner = Nothing
            Next
            MyBase.ClearItems()
            _owner.RefreshAll()
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraTreeList.Nodes

    ''' <summary>A node of a tree list: its column values, child nodes, check state and images; shown by its TreeNode.</summary>
    Public Class TreeListNode
        Private _values As New Dictionary(Of Integer, Object)
        Private ReadOnly _nodes As TreeListNodes
        Private _owner As TreeListNodes
        Private _checkState As CheckState
        Private _expanded As Boolean
        Private _imageIndex As Integer = -1, _stateImageIndex As Integer = -1
        Private _visible As Boolean = True
        Private _tag As Object
        Friend ReadOnly TreeNode As New TreeNode
        Friend PendingState As CheckState?
        Friend AllowCheck As Boolean = True

        ''' <summary>A node not yet in a tree list (AppendNode or TreeListNodes.Add puts it in).</summary>
        Public Sub New()
            Me.New(-1, Nothing)
        End Sub
        Public Sub New(ByVal nodeID As Integer, ByVal owner As TreeListNodes)
            Id = nodeID
            _owner = owner
            _nodes = New TreeListNodes(Nothing, Me)
            TreeNode.Tag = Me
        End Sub

        Public Property Id As Integer
        Public Property Owner As TreeListNodes
            Get
                Return _owner
            End Get
            Friend Set(value As TreeListNodes)
                _owner = value
            End Set
        End Property
        Public ReadOnly Property Nodes As TreeListNodes
            Get
                Return _nodes
            End Get
        End Property
        Public ReadOnly Property TreeList As TreeList
            Get
                Return If(_owner Is Nothing, Nothing, _owner.TreeList)
            End Get
        End Property
        Public ReadOnly Property ParentNode As TreeListNode
            Get
                Return If(_owner Is Nothing, Nothing, _owner.ParentNode)
            End Get
        End Property
        Public ReadOnly Property Level As Integer
            Get
                Return If(ParentNode Is Nothing, 0, ParentNode.Level + 1)
            End Get
        End Property
        Public ReadOnly Property HasChildren As Boolean
            Get
                Return _nodes.Count > 0
            End Get
        End Property
        Public ReadOnly Property Index As Integer
            Get
                Return If(_owner Is Nothing, -1, _owner.IndexOf(Me))
            End Get
        End Property
        Public Property Tag As Object
            Get
                Return _tag
            End Get
            Set(value As Object)
                _tag = value
            End Set
        End Property
        ''' <summary>
        ''' Only stored: the TreeNode stays on screen, whereas setting Visible to False in a real
        ''' TreeList hides the node.
        ''' </summary>
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
            End Set
        End Property
        ''' <summary>
        ''' Selected and Focused are the same flag here, and setting either to False does nothing.
        ''' In DevExpress, a node can be selected without focus when MultiSelect is on.
        ''' </summary>
        Public Property Selected As Boolean
            Get
                Return TreeList IsNot Nothing AndAlso TreeList.FocusedNode Is Me
            End Get
            Set(value As Boolean)
                If value AndAlso TreeList IsNot Nothing Then TreeList.FocusedNode = Me
            End Set
        End Property
        Public Property Focused As Boolean
            Get
                Return Selected
            End Get
            Set(value As Boolean)
                Selected = value
            End Set
        End Property

        Public Property Expanded As Boolean
            Get
                Return _expanded
            End Get
            Set(value As Boolean)
                _expanded = value
                If value Then TreeNode.Expand() Else TreeNode.Collapse()
            End Set
        End Property
        Friend WriteOnly Property ExpandedInternal As Boolean
            Set(value As Boolean)
                _expanded = value
            End Set
        End Property
        Public Sub ExpandAll()
            Expanded = True
            For Each c As TreeListNode In _nodes
                c.ExpandAll()
            Next
        End Sub
        ''' <summary>Expands the node, and with bExpandChildren its whole branch.</summary>
        Public Overridable Sub Expand(ByVal bExpandChildren As Boolean)
            If bExpandChildren Then ExpandAll() Else Expanded = True
        End Sub

        Public Property CheckState As CheckState
            Get
                Return _checkState
            End Get
            Set(value As CheckState)
                _checkState = value
                Dim tl = TreeList
                If tl IsNot Nothing Then tl.SyncTree(Sub() TreeNode.Checked = (value = CheckState.Checked)) Else TreeNode.Checked = (value = CheckState.Checked)
                UpdateTreeNode()
            End Set
        End Property
        Friend Sub SetCheckStateFromTree(ByVal value As CheckState)
            _checkState = value
            If TreeNode.Checked <> (value = CheckState.Checked) Then
                Dim tl = TreeList
                If tl IsNot Nothing Then tl.SyncTree(Sub() TreeNode.Checked = (value = CheckState.Checked))
            End If
            UpdateTreeNode()
        End Sub
        Public Property Checked As Boolean
            Get
                Return _checkState = CheckState.Checked
            End Get
            Set(value As Boolean)
                CheckState = If(value, CheckState.Checked, CheckState.Unchecked)
            End Set
        End Property

        Public Property ImageIndex As Integer
            Get
                Return _imageIndex
            End Get
            Set(value As Integer)
                _imageIndex = value : UpdateTreeNode()
            End Set
        End Property
        Public Property StateImageIndex As Integer
            Get
                Return _stateImageIndex
            End Get
            Set(value As Integer)
                _stateImageIndex = value : UpdateTreeNode()
            End Set
        End Property

        ''' <summary>Takes the column values: an array (one per column) or a single value for the first column.</summary>
        Friend Sub SetData(ByVal nodeData As Object)
            _values.Clear()
            If TypeOf nodeData Is Object() Then
                Dim arr = CType(nodeData, Object())
                For i = 0 To arr.Length - 1
                    _values(i) = arr(i)
                Next
            ElseIf TypeOf nodeData Is Array AndAlso Not TypeOf nodeData Is String Then
                Dim arr = CType(nodeData, Array)
                For i = 0 To arr.Length - 1
                    _values(i) = arr.GetValue(i)
                Next
            ElseIf nodeData IsNot Nothing Then
                _values(0) = nodeData
            End If
            UpdateTreeNode()
        End Sub

        Private Function IndexOfColumn(ByVal col As Object) As Integer
            If TypeOf col Is Integer OrElse TypeOf col Is Short OrElse TypeOf col Is Long Then Return CInt(col)
            Dim tl = TreeList
            If TypeOf col Is Columns.TreeListColumn Then
                Dim c = CType(col, Columns.TreeListColumn)
                If tl IsNot Nothing AndAlso tl.Columns.Contains(c) Then Return tl.Columns.IndexOf(c)
                Return -1
            End If
            If TypeOf col Is String AndAlso tl IsNot Nothing Then
                Dim s = CStr(col)
                For i = 0 To tl.Columns.Count - 1
                    If String.Equals(tl.Columns(i).FieldName, s, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(tl.Columns(i).Name, s, StringComparison.OrdinalIgnoreCase) Then Return i
                Next
            End If
            Return -1
        End Function

        Public Function GetValue(ByVal column As Object) As Object
            Dim i = IndexOfColumn(column)
            Dim v As Object = Nothing
            If i >= 0 AndAlso _values.TryGetValue(i, v) Then Return v
            Return Nothing
        End Function
        Public Sub SetValue(ByVal column As Object, ByVal value As Object)
            Dim i = IndexOfColumn(column)
            If i < 0 Then Exit Sub
            _values(i) = value
            UpdateTreeNode()
            Dim tl = TreeList
            If tl IsNot Nothing Then tl.RaiseCellValueChanged(Me, If(i < tl.Columns.Count, tl.Columns(i), Nothing), value)
        End Sub
        Public Function GetDisplayText(ByVal column As Object) As String
            ' Plain Convert.ToString of the value: column formats and repository editors are not
            ' applied, unlike the display text of a real TreeList.
            Return Convert.ToString(GetValue(column))
        End Function
        Default Public Property Item(ByVal column As Object) As Object
            Get
                Return GetValue(column)
            End Get
            Set(value As Object)
                SetValue(column, value)
            End Set
        End Property

        ''' <summary>Puts the text, check and images onto the TreeNode.</summary>
        Friend Sub UpdateTreeNode()
            Dim tl = TreeList
            Dim sText As String
            If tl IsNot Nothing AndAlso tl.Columns.Count > 0 Then
                Dim vis = tl.Columns.VisibleColumns
                If vis.Count = 0 Then vis = New List(Of Columns.TreeListColumn) From {tl.Columns(0)}
                ' The visible columns' values are joined into one label, with empty values
                ' skipped, instead of being shown in separate cells under headers.
                sText = String.Join("   ", vis.Select(Function(c) Convert.ToString(GetValue(c))).Where(Function(s) s <> ""))
            Else
                sText = Convert.ToString(GetValue(0))
            End If
            If TreeNode.Text <> sText Then TreeNode.Text = sText
            If tl IsNot Nothing Then
                Dim iImg = If(tl.UsesStateImages, _stateImageIndex, _imageIndex)
                If TreeNode.ImageIndex <> iImg Then TreeNode.ImageIndex = iImg
                If TreeNode.SelectedImageIndex <> iImg Then TreeNode.SelectedImageIndex = iImg
                Dim app = tl.GetNodeStyle(Me)
                ' TreeView check boxes have only two states, so Indeterminate shows as grey text
                ' beside an unchecked box, while a real TreeList draws a third, filled box state.
                TreeNode.ForeColor = If(app.Options.UseForeColor, app.ForeColor, If(_checkState = CheckState.Indeterminate, SystemColors.GrayText, Color.Empty))
                TreeNode.BackColor = If(app.Options.UseBackColor, app.BackColor, Color.Empty)
                If app.Options.UseFont Then TreeNode.NodeFont = app.Font
            End If
        End Sub
    End Class

    ''' <summary>The child nodes of a node (or the root nodes of a tree list).</summary>
    Public Class TreeListNodes
        Implements IEnumerable
        Private ReadOnly _list As New List(Of TreeListNode)
        Private ReadOnly _treeList As TreeList
        Private ReadOnly _parent As TreeListNode

        Public Sub New(ByVal treeList As TreeList, ByVal parent As TreeListNode)
            _treeList = treeList : _parent = parent
        End Sub

        Public ReadOnly Property TreeList As TreeList
            Get
                If _treeList IsNot Nothing Then Return _treeList
                Return If(_parent Is Nothing, Nothing, _parent.TreeList)
            End Get
        End Property
        Public ReadOnly Property ParentNode As TreeListNode
            Get
                Return _parent
            End Get
        End Property
        Private ReadOnly Property TreeNodes As TreeNodeCollection
            Get
                If _parent IsNot Nothing Then Return _parent.TreeNode.Nodes
                Return _treeList.Tree.Nodes
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As TreeListNode
            Get
                Return _list(index)
            End Get
        End Property
        Public Function IndexOf(ByVal node As TreeListNode) As Integer
            Return _list.IndexOf(node)
        End Function
        Public Function Contains(ByVal node As TreeListNode) As Boolean
            Return _list.Contains(node)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.ToList().GetEnumerator()
        End Function

        ''' <summary>Adds a node with the values in nodeData.</summary>
        Public Function Add(ByVal nodeData As Object) As TreeListNode
            Dim tl = TreeList
            If tl IsNot Nothing Then Return tl.AppendNode(nodeData, _parent)
            Dim n As New TreeListNode(-1, Me)
            n.SetData(nodeData)
            AddNode(n)
            Return n
        End Function
        Public Function Add(ByVal node As TreeListNode) As TreeListNode
            If node.Owner IsNot Nothing AndAlso node.Owner IsNot Me AndAlso node.Owner.Contains(node) Then node.Owner.Detach(node)
            AddNode(node)
            Return node
        End Function

        Friend Sub AddNode(ByVal node As TreeListNode)
            node.Owner = Me
            If node.Id < 0 AndAlso TreeList IsNot Nothing Then node.Id = TreeList.NextId()
            _list.Add(node)
            If TreeList IsNot Nothing OrElse _parent IsNot Nothing Then
                If node.TreeNode.Parent IsNot Nothing OrElse node.TreeNode.TreeView IsNot Nothing Then node.TreeNode.Remove()
                TreeNodes.Add(node.TreeNode)
            End If
            RefreshSubtree(node)
            ' As in a tree list, the first node added to an empty list takes the focus.
            Dim tl = TreeList
            If tl IsNot Nothing AndAlso tl.FocusedNode Is Nothing AndAlso _parent Is Nothing AndAlso _list.Count = 1 Then tl.FocusedNode = node
        End Sub

        Private Shared Sub RefreshSubtree(ByVal node As TreeListNode)
            node.UpdateTreeNode()
            If node.TreeList IsNot Nothing Then
                Dim n = node
                node.TreeList.SyncTree(Sub() n.TreeNode.Checked = n.Checked)
            End If
            For Each c As TreeListNode In node.Nodes
                RefreshSubtree(c)
            Next
        End Sub

        Friend Sub Detach(ByVal node As TreeListNode)
            _list.Remove(node)
            node.TreeNode.Remove()
        End Sub

        Friend Sub MoveTo(ByVal node As TreeListNode, ByVal index As Integer)
            Dim tl = TreeList
            Dim bFocused = tl IsNot Nothing AndAlso tl.FocusedNode Is node
            _list.Remove(node)
            index = Math.Max(0, Math.Min(index, _list.Count))
            _list.Insert(index, node)
            If tl IsNot Nothing Then
                tl.SyncTree(Sub()
                                node.TreeNode.Remove()
                                TreeNodes.Insert(index, node.TreeNode)
                                If bFocused Then tl.Tree.SelectedNode = node.TreeNode
                            End Sub)
            End If
        End Sub

        Public Sub Remove(ByVal node As TreeListNode)
            If Not _list.Contains(node) Then Exit Sub
            Detach(node)
            If TreeList IsNot Nothing Then TreeList.NodeRemoved(node)
        End Sub
        Public Sub RemoveAt(ByVal index As Integer)
            Remove(_list(index))
        End Sub
        Public Sub Clear()
            For Each n In _list.ToList()
                Remove(n)
            Next
        End Sub
    End Class

End Namespace
