Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes

''' <summary>
''' The tree list of the LANTAVIA screens: a TreeList whose nodes are LANTAVIA_DX_TreeListNode
''' (each with its NodeInfo), set up as a single captioned column, drawn with the colours of its
''' UISettings and each node's NodeInfo.ForeColor.
''' </summary>
Public Class LANTAVIA_DX_TreeList
    Inherits TreeList

    Private _typUISettings As New cls_MachineProfile_UISettings

    ''' <summary>When False a double-click on a node starts nothing.</summary>
    Public Property CanExecuteAction As Boolean = True
    ''' <summary>When False no node can be expanded.</summary>
    Public Property CanExpand As Boolean = True

    Public Sub New()
        MyBase.New()
        AddHandler Me.NodeCellStyle, AddressOf TreeList_NodeCellStyle
        AddHandler Me.BeforeExpand, AddressOf TreeList_BeforeExpand
    End Sub

    Private Sub TreeList_BeforeExpand(ByVal sender As Object, ByVal e As BeforeExpandEventArgs)
        If Not CanExpand Then e.CanExpand = False
    End Sub

    Public Property UISettings As cls_MachineProfile_UISettings
        Get
            Return _typUISettings
        End Get
        Set(ByVal Value As cls_MachineProfile_UISettings)
            _typUISettings = If(Value, New cls_MachineProfile_UISettings)
            Me.Refresh()
        End Set
    End Property

    Protected Overrides Function CreateNode(ByVal nodeID As Integer, ByVal owner As TreeListNodes, ByVal tag As Object) As TreeListNode
        Return New LANTAVIA_DX_TreeListNode(nodeID, owner)
    End Function

    ''' <summary>Replaces the columns by one visible column with the caption sCaption.</summary>
    Public Sub FormatAndCreateSingleColumn(ByVal sCaption As String)
        Me.Columns.Clear()
        Dim colMain As DevExpress.XtraTreeList.Columns.TreeListColumn = Me.Columns.Add()
        colMain.Caption = sCaption
        colMain.FieldName = sCaption
        colMain.Visible = True
        colMain.VisibleIndex = 0
        colMain.OptionsColumn.AllowEdit = False
        Me.OptionsView.ShowColumns = False
    End Sub

    ''' <summary>Nodes can be neither edited nor checked.</summary>
    Public Sub MakeNonEditable()
        Me.OptionsBehavior.Editable = False
        Me.OptionsView.ShowCheckBoxes = False
    End Sub

    ''' <summary>Nodes cannot be edited, but their check boxes can be ticked.</summary>
    Public Sub MakeNonEditableButCheckable()
        Me.OptionsBehavior.Editable = False
        Me.OptionsView.ShowCheckBoxes = True
    End Sub

    Private Sub TreeList_NodeCellStyle(ByVal sender As Object, ByVal e As GetCustomNodeCellStyleEventArgs)
        Dim ndeNode As LANTAVIA_DX_TreeListNode = TryCast(e.Node, LANTAVIA_DX_TreeListNode)
        If ndeNode IsNot Nothing AndAlso Not ndeNode.NodeInfo.ForeColor.IsEmpty Then
            e.Appearance.ForeColor = ndeNode.NodeInfo.ForeColor
        ElseIf Not _typUISettings.CustomForeColour.IsEmpty Then
            e.Appearance.ForeColor = _typUISettings.CustomForeColour
        End If
        If e.Node Is Me.FocusedNode Then
            If Not _typUISettings.FocusedForeColour.IsEmpty Then e.Appearance.ForeColor = _typUISettings.FocusedForeColour
            If Not _typUISettings.FocusedBackColour.IsEmpty Then e.Appearance.BackColor = _typUISettings.FocusedBackColour
        End If
        If _typUISettings.Font IsNot Nothing Then e.Appearance.Font = _typUISettings.Font
    End Sub

    Protected Overrides Sub OnDoubleClick(ByVal e As EventArgs)
        If Not CanExecuteAction Then Exit Sub
        MyBase.OnDoubleClick(e)
    End Sub

End Class

''' <summary>A node of LANTAVIA_DX_TreeList; NodeInfo holds what the node stands for.</summary>
Public Class LANTAVIA_DX_TreeListNode
    Inherits TreeListNode

    Public ReadOnly Property NodeInfo As New clsNodeInfo

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal nodeID As Integer, ByVal owner As TreeListNodes)
        MyBase.New(nodeID, owner)
    End Sub

    ''' <summary>Opens the node (unless its tree list's CanExpand is off); with bExpandChildren its whole branch.</summary>
    Public Overrides Sub Expand(ByVal bExpandChildren As Boolean)
        Dim tlOwner As LANTAVIA_DX_TreeList = TryCast(Me.TreeList, LANTAVIA_DX_TreeList)
        If tlOwner IsNot Nothing AndAlso Not tlOwner.CanExpand Then Exit Sub
        MyBase.Expand(bExpandChildren)
    End Sub

    ''' <summary>Closes the node; with bCollapseChildren its whole branch.</summary>
    Public Sub Collapse(ByVal bCollapseChildren As Boolean)
        If bCollapseChildren Then
            For Each ndeChild As TreeListNode In Me.Nodes
                Dim ndeLANTAVIA As LANTAVIA_DX_TreeListNode = TryCast(ndeChild, LANTAVIA_DX_TreeListNode)
                If ndeLANTAVIA IsNot Nothing Then
                    ndeLANTAVIA.Collapse(True)
                Else
                    ndeChild.Expanded = False
                End If
            Next
        End If
        Me.Expanded = False
    End Sub

    ''' <summary>Takes the node (and its children) out of its tree.</summary>
    Public Sub Remove()
        If Me.Owner IsNot Nothing Then Me.Owner.Remove(Me)
    End Sub

End Class

''' <summary>What a tree node stands for: its menu or record name and key, and how it is drawn.</summary>
Public Class clsNodeInfo
    Public Property Name As String = ""
    Public Property KeyID As Long
    Public Property DocumentType As Object
    Public Property ForeColor As Color = Color.Empty
End Class

''' <summary>The display settings of a tree list on this machine.</summary>
Public Class cls_MachineProfile_UISettings
    Public Property ProfileType As Object
    Public Property ShowIcons As Boolean
    Public Property EnableHotTrack As Boolean
    Public Property Font As Font
    Public Property ForeColour As Color = Color.Empty
    Public Property CustomForeColour As Color = Color.Empty
    Public Property FocusedBackColour As Color = Color.Empty
    Public Property FocusedForeColour As Color = Color.Empty
    Public Property HotTrackForeColour As Color = Color.Empty
    Public Property NoPermissionsForeColour As Color = Color.Empty
    Public Property MenuWidth As Long
    Public Property RowHeight As Long
    Public Property TreeLevelWidth As Integer
End Class

''' <summary>The menu tree of the program; IconIndex names its state images in frmImageLibrary.imgcol.</summary>
Public Class LANTAVIA_DX_Menu
    Public Enum IconIndex
        ''' <summary>A function group (also used for user groups).</summary>
        FunctionGroup = 26
        ''' <summary>A member of a group: a user.</summary>
        Member = 27
    End Enum
End Class

''' <summary>The shared images of the tree lists (state images by index).</summary>
Public Class frmImageLibrary
    Inherits Form

    Public ReadOnly Property imgcol As New DevExpress.Utils.ImageCollection
End Class

''' <summary>Declared by the price level screen for its selection grid; it holds no settings of its own.</summary>
Public Class clsDataGridInitialiser
End Class
