''' <summary>
''' Maintains a tree of function records loaded through clsFunction.GetFunctions, either the web set
''' or the configuration set depending on WebMode, and lets the user add, edit, delete, view and
''' rearrange them. Each tree node stores a function ID in its Tag, and _lstFunctions maps that ID
''' to the cls_Function object, so every action reads the node's Tag and then looks the object up in
''' the list. Tree moves and edits change only the in-memory objects and nodes until Save renumbers
''' SortingPosition by walking the tree and passes the whole set, deleted records included, to
''' clsFunction.SaveFunctions. In Edit mode the form takes a record lock on load, falls back to View
''' mode when it cannot get one, and releases the lock on close only if it is still in Edit mode.
''' _ndeFocusedNode mirrors the tree's focused node and must be current before any menu or move
''' action runs.
''' </summary>
Public Class frmFunction

    ''' <summary>
    ''' Kept in step with trvFunctions.FocusedNode by trvFunctions_FocusedNodeChanged; Nothing means
    ''' no node is focused, and the menu actions then either warn or do nothing.
    ''' </summary>
    Private _ndeFocusedNode As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode
    ''' <summary>
    ''' Keyed by function ID (the same value stored in each node's Tag) and holding the cls_Function
    ''' for that node; deleted records stay here, flagged _IsDeleted, so SaveFunctions still passes
    ''' them on.
    ''' </summary>
    Private _lstFunctions As New SortedList
    ''' <summary>
    ''' Running counter shared by SaveFunctions and the recursive SortNumbers; it is reset to 0
    ''' before each save and ends at the number of live nodes plus the number of deleted records.
    ''' </summary>
    Private _iNodeCounter As Integer
    ''' <summary>
    ''' Besides the Mode property, frmFunction_Load can change this from Edit to View when the lock
    ''' is not obtained, which in turn stops frmFunction_Closed from unlocking.
    ''' </summary>
    Private _eMode As LANTAVIA.Enums.enumFormOpeningMode
    Private _lLockTypeID As Long 'LockTypeID looked up once only in Form_Load
    Private _bWebMode As Boolean

    Private WithEvents mnuAdd As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuEdit As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuDelete As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuInsertAfter As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuInsertBefore As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuView As System.Windows.Forms.ToolStripMenuItem

#Region "PROPERTIES"
    ''' <summary>
    ''' Setting the mode also sets the caption and the form Name; View additionally makes every
    ''' control read-only straight away.
    ''' </summary>
    Public Property Mode() As LANTAVIA.Enums.enumFormOpeningMode
        Get
            Return _eMode
        End Get
        Set(ByVal Value As LANTAVIA.Enums.enumFormOpeningMode)
            _eMode = Value

            Select Case _eMode
                Case LANTAVIA.Enums.enumFormOpeningMode.AddNew
                    Me.Text() = "Functions -  Entry"
                    Me.Name = "frmFunctionEntry"
                Case LANTAVIA.Enums.enumFormOpeningMode.Edit
                    Me.Text() = "Maintain Functions"
                    ' WebMode is read at the moment Mode is set, so WebMode has to be assigned
                    ' first for the web caption to appear.
                    If WebMode = True Then
                        Me.Text() = "Maintain Web Functions"
                    End If
                    Me.Name = "frmFunctionEdit"
                Case LANTAVIA.Enums.enumFormOpeningMode.View
                    Me.Text() = "Functions - View"
                    Me.Name = "frmFunctionView"
                    Call ChangeReadonly(True)
            End Select
        End Set
    End Property
    Public Property WebMode As Boolean
        Get
            Return (_bWebMode)
        End Get
        Set(value As Boolean)
            _bWebMode = value
        End Set
    End Property
#End Region

#Region "EVENTS"
    ''' <summary>
    ''' With no node focused, AddNewNode creates a top-level record; with a node focused, it creates
    ''' a child of that node.
    ''' </summary>
    Private Sub mnuAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAdd.Click
        Try
            Call AddNewNode(False, False)

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Gets a new record from the entry dialog, registers it in _lstFunctions under its new ID, and
    ''' places its node as a top-level node, a sibling of the focused node, or a child of the
    ''' focused node; bInsertBefore and bInsertAfter choose the sibling position and are never both
    ''' True from the callers here.
    ''' </summary>
    Private Sub AddNewNode(ByVal bInsertBefore As Boolean, ByVal bInsertAfter As Boolean)
        Try
            Dim objFunction As LANTAVIA.Entities.cls_Function = GetNewNode()
            ' Nothing means the dialog was cancelled, so neither the list nor the tree is changed.
            If objFunction Is Nothing Then Exit Sub

            ' The object must be in the list before the node gets its Tag, because every later
            ' lookup goes from Tag to this list.
            _lstFunctions(objFunction.ID) = objFunction

            Dim Values(0) As Object
            Values(0) = objFunction.Description
            Dim ndeNewFunction As New LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode()

            ' ParentID 0 is what LoadFunctions treats as top level.
            ' An insert before or after a top-level node is a top-level record too.
            If _ndeFocusedNode Is Nothing OrElse ((bInsertBefore = True OrElse bInsertAfter = True) AndAlso _ndeFocusedNode.ParentNode Is Nothing) Then
                'New record at top level
                objFunction.ParentID = 0
                ndeNewFunction = trvFunctions.AppendNode(Values, -1)
            ElseIf bInsertBefore = True OrElse bInsertAfter = True Then
                'New record sibling of selected node
                objFunction.ParentID = CType(_lstFunctions(_ndeFocusedNode.ParentNode.Tag), LANTAVIA.Entities.cls_Function).ID
                ndeNewFunction = trvFunctions.AppendNode(Values, _ndeFocusedNode.ParentNode)
            Else
                'New record child of selected parent
                objFunction.ParentID = CType(_lstFunctions(_ndeFocusedNode.Tag), LANTAVIA.Entities.cls_Function).ID
                ndeNewFunction = trvFunctions.AppendNode(Values, _ndeFocusedNode)
            End If

            ' The Tag links the node to its entry in _lstFunctions; without it, edit, delete, move
            ' and save would all fail to find the object.
            ndeNewFunction.Tag = objFunction.ID

            If bInsertBefore = True Then
                ' The new node has just been appended beside the focused node, so this index is
                ' applied among the focused node's siblings.
                trvFunctions.SetNodeIndex(ndeNewFunction, trvFunctions.GetNodeIndex(_ndeFocusedNode))
            End If

            If bInsertAfter = True Then
                ' Example: if the focused node is at index 2 among its siblings, the new node is
                ' moved to index 3, directly after it; for insert before it would take index 2 and
                ' push the focused node to 3.
                trvFunctions.SetNodeIndex(ndeNewFunction, trvFunctions.GetNodeIndex(_ndeFocusedNode) + 1)
            End If

            'set focusednode to newly added node
            trvFunctions.FocusedNode = ndeNewFunction

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the item dialog in Edit mode on the focused node's own cls_Function object, then
    ''' refreshes the node text from that object.
    ''' </summary>
    Private Sub mnuEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEdit.Click
        Try
            If _ndeFocusedNode Is Nothing = True Then

                Call gchlHandler.MLMsg_Handler("frmFunction_1", MsgBoxStyle.Exclamation)
            Else
                'edit function
                Dim objFunction As LANTAVIA.Entities.cls_Function
                Dim frmItem As Object = New frmFunctionItem
                objFunction = CType(_lstFunctions(_ndeFocusedNode.Tag), LANTAVIA.Entities.cls_Function)

                ' WebMode is assigned before Mode, because the item form's Mode setter may read
                ' it, as this form's own setter does.
                frmItem.WebMode = _bWebMode
                frmItem.Mode = LANTAVIA.Enums.enumFormOpeningMode.Edit
                frmItem.FunctionClass = objFunction
                ' Applies translated texts to the dialog before it is shown.
                Call gchlHandler.MultiLingualObject.ChangeLanguage(frmItem)
                ' The dialog result is not checked; the node text is re-read from the object
                ' afterwards in every case.
                frmItem.ShowDialog()

                'update description
                _ndeFocusedNode.SetValue(0, objFunction.Description)
            End If

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Insert before and after need a focused node to position against, so they warn instead of
    ''' falling back to top level as New does.
    ''' </summary>
    Private Sub mnuInsertAfter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInsertAfter.Click
        Try
            If _ndeFocusedNode Is Nothing = True Then

                Call gchlHandler.MLMsg_Handler("frmFunction_1", MsgBoxStyle.Exclamation)
            Else
                Call AddNewNode(False, True)
            End If
        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub mnuInsertBefore_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInsertBefore.Click
        Try
            If _ndeFocusedNode Is Nothing = True Then

                Call gchlHandler.MLMsg_Handler("frmFunction_1", MsgBoxStyle.Exclamation)
            Else
                Call AddNewNode(True, False)
            End If
        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the item dialog in AddNew mode on a fresh cls_Function and returns that object with an
    ''' ID only when the user confirms with OK, otherwise Nothing.
    ''' </summary>
    Private Function GetNewNode() As LANTAVIA.Entities.cls_Function
        GetNewNode = New LANTAVIA.Entities.cls_Function
        Try
            Dim objNode As New LANTAVIA.Entities.cls_Function
            Dim frmItem As Object = New frmFunctionItem
            frmItem.Mode = LANTAVIA.Enums.enumFormOpeningMode.AddNew
            ' The dialog receives the very object that this function returns, so whatever the
            ' dialog fills in travels back to AddNewNode.
            frmItem.FunctionClass = GetNewNode
            frmItem.WebMode = _bWebMode
            Dim nRslt As DialogResult
            Call gchlHandler.MultiLingualObject.ChangeLanguage(frmItem)
            nRslt = frmItem.ShowDialog
            If nRslt = DialogResult.OK Then
                ' The ID comes from the current clock ticks, which gives a new in-memory record a
                ' large key that can be told apart from the other keys in _lstFunctions.
                GetNewNode.ID = Now.Ticks()
            Else
                GetNewNode = Nothing
            End If
        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return GetNewNode

    End Function
    ''' <summary>
    ''' Removes the focused node and its whole subtree from the tree and flags their records as
    ''' deleted; the database changes only when Save is pressed.
    ''' </summary>
    Private Sub mnuDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDelete.Click
        Try
            If _ndeFocusedNode Is Nothing = True Then
                Call gchlHandler.MLMsg_Handler("frmFunction_1", MsgBoxStyle.Exclamation)
            Else
                ' Confirmation is asked for only when the node has children; a leaf is removed
                ' without a prompt.
                If _ndeFocusedNode.Nodes.Count > 0 Then
                    'does the user want to delete children as well?
                    Dim ans As MsgBoxResult = gchlHandler.MLMsg_Handler("frmFunction_2", MsgBoxStyle.Question + MsgBoxStyle.YesNo)

                    If ans <> MsgBoxResult.Yes Then Exit Sub
                End If

                'delete children
                Call DeleteChildren(_ndeFocusedNode)
                ' The removed node must not stay recorded as focused, or later actions would look
                ' up a node that is no longer in the tree.
                _ndeFocusedNode = Nothing
            End If
        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes depth first: every child is flagged and removed before the node itself.
    ''' </summary>
    Private Sub DeleteChildren(ByVal ndeNode As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode)
        Try
            ' The child count is fixed before the loop because each recursive call removes a child
            ' and shrinks the collection.
            Dim lUpper As Integer = ndeNode.Nodes.Count - 1
            Dim objFunction As LANTAVIA.Entities.cls_Function

            For lCount As Integer = 0 To lUpper
                ' Always index 0: after the first child is removed the next one moves to the
                ' front, so a node with 3 children passes through the loop 3 times, each time on
                ' Item(0).
                Call DeleteChildren(CType(ndeNode.Nodes.Item(0), LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode))
            Next

            objFunction = CType(_lstFunctions(ndeNode.Tag), LANTAVIA.Entities.cls_Function)
            ' The record is flagged, not taken out of _lstFunctions, so SaveFunctions still sends
            ' it with the rest.
            objFunction._IsDeleted = True
            ndeNode.Remove()

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Read-only viewing of the focused record; with no node focused it silently does nothing.
    ''' </summary>
    Private Sub mnuView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuView.Click
        Try
            If _ndeFocusedNode Is Nothing = True Then Exit Sub
            Dim objFunction As LANTAVIA.Entities.cls_Function = CType(_lstFunctions(_ndeFocusedNode.Tag), LANTAVIA.Entities.cls_Function)
            Dim frmItem As New frmFunctionItem
            frmItem.WebMode = _bWebMode
            frmItem.Mode = LANTAVIA.Enums.enumFormOpeningMode.View
            frmItem.FunctionClass = objFunction
            frmItem.ShowDialog()

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Takes the edit lock when needed, loads the tree, then sets which menu items are visible for
    ''' the final mode.
    ''' </summary>
    Private Sub frmFunction_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Dim strUser As String = ""
            Dim blnLockSet As Boolean = False

            'LockTypeID is the same for all LockRecord and UnLockRecord calls made here and by LANTAVIA_Preferences system
            'But only ever look LockTypeID up once
            _lLockTypeID = gtypConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE")

            'Can only lock record once form is loaded
            If _eMode = LANTAVIA.Enums.enumFormOpeningMode.Edit Then
                ' The lock always covers record 0, so one lock guards the whole function tree
                ' rather than a single record; strUser is passed to the lock check and then to the
                ' locked message.
                Select Case DBStructure.clsRecordLock.CheckLock(_lLockTypeID, 0, False, gtypConnection, strUser, "", 0)

                    ' No existing lock: try to take it; a False result means the lock was not
                    ' obtained and the form drops to View.
                    Case LANTAVIA.Enums.TrueFalseErrorType.No

                        'Try to get lock - there may be another process running
                        If DBStructure.clsRecordLock.LockRecord(_lLockTypeID, 0, gtypConnection, Me.Text()) = False Then
                            blnLockSet = True
                        End If

                    ' Someone else holds the lock, so the user is told and the form opens
                    ' read-only.
                    Case LANTAVIA.Enums.TrueFalseErrorType.Yes
                        Call gchlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, strUser)
                        blnLockSet = True

                    ' When the lock check errors, the form still tries to take the lock and only
                    ' drops to View if that fails.
                    Case LANTAVIA.Enums.TrueFalseErrorType.Err

                        'Try to get lock - there may be another process running
                        If DBStructure.clsRecordLock.LockRecord(_lLockTypeID, 0, gtypConnection, Me.Text()) = False Then
                            blnLockSet = True
                        End If
                End Select

                ' Changing _eMode directly rather than through Mode leaves the caption and Name as
                ' they were for Edit.
                If blnLockSet = True Then
                    'Mode view
                    _eMode = LANTAVIA.Enums.enumFormOpeningMode.View
                    Call ChangeReadonly(True)
                End If
            End If

            ' Loading comes after the mode decision so that the tree is filled whether or not
            ' editing is allowed.
            Call LoadFunctions()

            ' In View mode only View is offered; in the other modes View is hidden and the
            ' remaining items are then shown or hidden per focus by
            ' trvFunctions_FocusedNodeChanged.
            If _eMode = LANTAVIA.Enums.enumFormOpeningMode.View Then
                'Hide all menu options
                mnuInsertAfter.Visible = False
                mnuInsertBefore.Visible = False
                mnuEdit.Visible = False
                mnuDelete.Visible = False
                mnuAdd.Visible = False
                mnuView.Visible = True
            Else
                mnuView.Visible = False
            End If

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the tree's context menu the first time this handler runs; later resizes find
    ''' ContextMenuStrip already set and leave it alone.
    ''' </summary>
    Private Sub frmFunction_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            If trvFunctions.ContextMenuStrip Is Nothing Then
                Dim oContextMenu As New ContextMenuStrip

                ' Assigning these WithEvents fields attaches their Click handlers, so the menu
                ' actions only work once this block has run.
                mnuAdd = New ToolStripMenuItem("New")
                mnuEdit = New ToolStripMenuItem("Edit")
                mnuDelete = New ToolStripMenuItem("Delete")
                mnuInsertBefore = New ToolStripMenuItem("Insert Before")
                mnuInsertAfter = New ToolStripMenuItem("Insert After")
                mnuView = New ToolStripMenuItem("View")


                With oContextMenu.Items

                    .Add(mnuAdd)
                    .Add(mnuEdit)
                    .Add(mnuDelete)
                    .Add(mnuInsertBefore)
                    .Add(mnuInsertAfter)
                    .Add(mnuView)
                End With

                'assign the context menu to the tree
                trvFunctions.ContextMenuStrip = oContextMenu
            End If

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Only a form still in Edit mode took the lock in frmFunction_Load, so only that case unlocks;
    ''' a form that fell back to View does not release a lock held by someone else.
    ''' </summary>
    Private Sub frmFunction_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        Try
            'Check to see if the form was in edit mode
            If _eMode = LANTAVIA.Enums.enumFormOpeningMode.Edit Then
                Call DBStructure.clsRecordLock.UnLockRecord(_lLockTypeID, 0, gtypConnection)
            End If

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Reloading clears the tree and _lstFunctions, so unsaved changes are dropped.
    ''' </summary>
    Public Overrides Sub Refresh()
        Try
            Call LoadFunctions()

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Try
            ' Cancel discards unsaved edits, moves, additions and deletions by rebuilding
            ' everything from the stored functions.
            Call LoadFunctions()

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            Call SaveFunctions()

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub btnMoveUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveUp.Click
        Try
            Call MoveUp()

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub btnMoveDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveDown.Click
        Try
            Call MoveDown()

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub btnMoveLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveLeft.Click
        Try
            Call MoveLeft()

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub btnMoveRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveRight.Click
        Try
            Call MoveRight()

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the focused node one place later among its siblings; ParentID is unchanged and the new
    ''' order is only kept through SortingPosition at save time.
    ''' </summary>
    Private Sub MoveDown()
        'move selected node down one position
        Try

            If _ndeFocusedNode Is Nothing = True Then Exit Sub

            Dim Sel As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode = _ndeFocusedNode


            ' Top-level nodes are counted in trvFunctions.Nodes and child nodes in the parent's
            ' Nodes; a node already at the last index stays where it is.
            If Sel.ParentNode Is Nothing Then
                If trvFunctions.Nodes.Count - 1 = trvFunctions.GetNodeIndex(Sel) Then Exit Sub
            Else
                If Sel.ParentNode.Nodes.Count - 1 = trvFunctions.GetNodeIndex(Sel) Then Exit Sub
            End If

            ' BeginUpdate and EndUpdate are paired, and the Catch block calls EndUpdate as well so
            ' that an error does not leave the tree's updating held open.
            trvFunctions.BeginUpdate()

            trvFunctions.SetNodeIndex(Sel, trvFunctions.GetNodeIndex(Sel) + 1)
            trvFunctions.FocusedNode = Sel

            trvFunctions.EndUpdate()

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            trvFunctions.EndUpdate()
        End Try
    End Sub
    Private Sub MoveUp()
        'move selected node up one position
        Try

            If _ndeFocusedNode Is Nothing = True Then Exit Sub
            ' A node at index 0 among its siblings has nothing before it to swap with.
            If trvFunctions.GetNodeIndex(_ndeFocusedNode) = 0 Then Exit Sub

            Dim Sel As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode = _ndeFocusedNode

            trvFunctions.BeginUpdate()

            trvFunctions.SetNodeIndex(Sel, trvFunctions.GetNodeIndex(Sel) - 1)
            trvFunctions.FocusedNode = Sel

            trvFunctions.EndUpdate()

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            trvFunctions.EndUpdate()
        End Try
    End Sub
    ''' <summary>
    ''' Promotes the focused node one level: it becomes the sibling placed directly after its former
    ''' parent, and its ParentID is changed to match.
    ''' </summary>
    Private Sub MoveLeft()
        Try

            If _ndeFocusedNode Is Nothing = True Then Exit Sub
            ' Top-level nodes cannot move further left.
            If _ndeFocusedNode.ParentNode Is Nothing Then Exit Sub

            Dim Sel As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode = _ndeFocusedNode
            ' The parent's index is captured before the move; e.g. a parent at top-level index 1
            ' gives position 2 for the promoted node.
            Dim lPreviousIndex As Integer = trvFunctions.GetNodeIndex(Sel.ParentNode) + 1
            Dim objFunction As LANTAVIA.Entities.cls_Function = CType(_lstFunctions(Sel.Tag), LANTAVIA.Entities.cls_Function)

            trvFunctions.BeginUpdate()

            If Sel.ParentNode.ParentNode Is Nothing Then
                ' Parent was top level, so the node becomes top level, and ParentID 0 is what
                ' LoadFunctions treats as top level.
                objFunction.ParentID = 0
                trvFunctions.MoveNode(Sel, Nothing)
                trvFunctions.SetNodeIndex(Sel, lPreviousIndex)
            Else
                Dim objParent As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode = CType(Sel.ParentNode, LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode)
                Dim objGrandparentNode As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode = CType(Sel.ParentNode.ParentNode, LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode)

                ' Otherwise the grandparent becomes the new parent, and its record ID is stored as
                ' the ParentID.
                objFunction.ParentID = CType(_lstFunctions(objGrandparentNode.Tag), LANTAVIA.Entities.cls_Function).ID
                trvFunctions.MoveNode(Sel, objGrandparentNode)
                trvFunctions.SetNodeIndex(Sel, trvFunctions.GetNodeIndex(objParent) + 1)
            End If

            trvFunctions.FocusedNode = Sel
            trvFunctions.EndUpdate()

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            trvFunctions.EndUpdate()
        End Try
    End Sub
    ''' <summary>
    ''' Demotes the focused node under its previous sibling and updates ParentID to that sibling's
    ''' ID.
    ''' </summary>
    Private Sub MoveRight()
        'move selected node one level to right i.e. make it a child of the node that preceeds it
        Try
            If _ndeFocusedNode Is Nothing = True Then Exit Sub
            ' The first node among its siblings has no previous sibling to become its parent.
            If trvFunctions.GetNodeIndex(_ndeFocusedNode) = 0 Then Exit Sub

            Dim Sel As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode = _ndeFocusedNode
            Dim ndeNewParent As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode

            'get new parent node first
            If Sel.ParentNode Is Nothing Then
                ' The new parent is chosen before the move, since moving the node changes the
                ' sibling indexes it was found by.
                ndeNewParent = trvFunctions.Nodes.Item(trvFunctions.GetNodeIndex(Sel) - 1)
            Else
                ndeNewParent = Sel.ParentNode.Nodes.Item(trvFunctions.GetNodeIndex(Sel) - 1)
            End If

            trvFunctions.BeginUpdate()

            trvFunctions.MoveNode(Sel, ndeNewParent)
            ndeNewParent.Expand(False)      'expand new parent

            trvFunctions.EndUpdate()
            trvFunctions.FocusedNode = Sel

            ' ParentID is set after the tree has changed; if the move fails, the Catch block is
            ' reached before ParentID is touched.
            Dim objFunction As LANTAVIA.Entities.cls_Function = CType(_lstFunctions(Sel.Tag), LANTAVIA.Entities.cls_Function)
            Dim objNewParent As LANTAVIA.Entities.cls_Function = CType(_lstFunctions(ndeNewParent.Tag), LANTAVIA.Entities.cls_Function)
            objFunction.ParentID = objNewParent.ID

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            trvFunctions.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Clicking on a cell focuses that node; clicking anywhere else clears the focus.
    ''' </summary>
    Private Sub trvFunctions_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles trvFunctions.MouseDown
        Try
            ' sender is late bound here, so CalcHitInfo is resolved at run time on the tree
            ' control.
            Dim info As DevExpress.XtraTreeList.TreeListHitInfo = sender.CalcHitInfo(e.Location)
            Dim ndeNode As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode = CType(If(info.HitInfoType = DevExpress.XtraTreeList.HitInfoType.Cell, info.Node, Nothing), LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode)

            trvFunctions.FocusedNode = ndeNode

            If ndeNode Is Nothing = True Then
                'Disable menu options when no node is selected
                Call trvFunctions_FocusedNodeChanged(Nothing, Nothing)
            End If

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps _ndeFocusedNode in step with the tree and shows the node-dependent menu items only
    ''' when a node is focused.
    ''' </summary>
    Private Sub trvFunctions_FocusedNodeChanged(ByVal sender As Object, ByVal e As DevExpress.XtraTreeList.FocusedNodeChangedEventArgs) Handles trvFunctions.FocusedNodeChanged
        'Purpose : To track when the selected node chages for the treeview
        Try
            _ndeFocusedNode = CType(trvFunctions.FocusedNode, LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode)

            Dim bEnabled As Boolean

            If _ndeFocusedNode Is Nothing = True Then
                bEnabled = False
            Else
                bEnabled = True
            End If

            ' In View mode the menu set by frmFunction_Load is left as it is; New is never hidden
            ' here, since adding at top level needs no focused node.
            If _eMode <> LANTAVIA.Enums.enumFormOpeningMode.View Then
                mnuInsertAfter.Visible = bEnabled
                mnuInsertBefore.Visible = bEnabled
                mnuEdit.Visible = bEnabled
                mnuDelete.Visible = bEnabled
            End If

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Ctrl plus an arrow key runs the same moves as the arrow buttons.
    ''' </summary>
    Private Sub trvFunctions_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles trvFunctions.KeyDown
        Try
            ' The modifiers must be exactly Control, so Ctrl+Shift+arrow or a plain arrow is left
            ' to the tree's normal handling.
            If sender.ModifierKeys <> Windows.Forms.Keys.Control Then Exit Sub

            Select Case e.KeyCode
                Case Keys.Left
                    Call MoveLeft()
                    e.Handled = True
                Case Keys.Right
                    Call MoveRight()
                    e.Handled = True
                Case Keys.Up
                    Call MoveUp()
                    e.Handled = True
                Case Keys.Down
                    Call MoveDown()
                    e.Handled = True
            End Select

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "FUNCTIONS"
    ''' <summary>
    ''' Rebuilds the tree and _lstFunctions from the stored functions, attaching each record under
    ''' the node of its ParentID.
    ''' </summary>
    Private Sub LoadFunctions()
        'Purpose : To load the screen functions in the treeview control
        Try
            Dim hshNodes As New Hashtable
            Dim lCount As Long
            Dim objFunction As LANTAVIA.Entities.cls_Function

            ' The tree, its column and the ID-to-object list are all reset, so any unsaved
            ' in-memory changes are lost here.
            trvFunctions.Nodes.Clear()
            trvFunctions.FormatAndCreateSingleColumn("Functions")
            _lstFunctions.Clear()

            Dim lstFunctions As SortedList

            'load functions
            If _bWebMode = True Then
                lstFunctions = clsFunction.GetFunctions(LANTAVIA.Enums.enumFunctionType.WebAll)
            Else
                lstFunctions = clsFunction.GetFunctions(LANTAVIA.Enums.enumFunctionType.ConfigAccess)
            End If

            ' A child is attached only if its parent appeared earlier in the returned list,
            ' because hshNodes holds only the nodes built so far.
            For lCount = 0 To lstFunctions.Count - 1
                objFunction = CType(lstFunctions.GetByIndex(lCount), LANTAVIA.Entities.cls_Function)

                Dim Values(0) As Object
                Values(0) = objFunction.Description
                Dim ndeNewFunction As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode

                If objFunction.ParentID = 0 Then
                    'add to top level
                    ndeNewFunction = trvFunctions.AppendNode(Values, -1)
                Else
                    'find parent node
                    Dim TargetNode As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode = CType(hshNodes(objFunction.ParentID), LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode)

                    ' A parent not yet seen is reported, and the record is placed at top level so
                    ' it still shows and can be moved back by the user.
                    If IsNothing(TargetNode) Then
                        Dim strMsg As String = "Error loading node - " & objFunction.Code & " - " & objFunction.Description & " cannot find parent node. Sorting positions may have become corrupted."
                        MessageBox.Show(strMsg)

                        ndeNewFunction = trvFunctions.AppendNode(Values, -1)
                    Else
                        ndeNewFunction = trvFunctions.AppendNode(Values, TargetNode)
                    End If
                End If

                With ndeNewFunction
                    .Tag = objFunction.ID           'store function id in tree node tag
                    ' Registers the node under its ID so that later records naming this ID as
                    ' ParentID can find it.
                    hshNodes.Item(objFunction.ID) = ndeNewFunction
                    _lstFunctions.Item(ndeNewFunction.Tag) = objFunction    'add function object to list - Refer to node tag to get function object
                End With
            Next

            'Clear nodes
            hshNodes.Clear()

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Checks the lock and that the tree is not empty, renumbers every live node in tree order,
    ''' gives deleted records the numbers after those, and saves the whole set ordered by position.
    ''' </summary>
    Private Sub SaveFunctions()
        'Purpose : To save any restructuring made to the functions tree
        Try
            Dim lCount As Integer
            Dim lstFunctionsByPosition As New SortedList
            Dim objFunction As LANTAVIA.Entities.cls_Function

            'record being edited should still be locked
            If _eMode = LANTAVIA.Enums.enumFormOpeningMode.Edit AndAlso DBStructure.clsRecordLock.CheckLock(_lLockTypeID, 0, True, gtypConnection, "", "", 0) <> LANTAVIA.Enums.TrueFalseErrorType.Yes Then
                Call gchlHandler.MLMsg_Handler("stdNotLockedError", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            'check to ensure some nodes exist
            If trvFunctions.Nodes.Count = 0 Then
                'No nodes
                Call gchlHandler.MLMsg_Handler("frmFunction_2", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            'renumber sorting order
            _iNodeCounter = 0

            Dim bNodesOK As Boolean

            For lCount = 0 To trvFunctions.Nodes.Count - 1
                bNodesOK = SortNumbers(CType(trvFunctions.Nodes.Item(lCount), LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode))
                ' If any node fails to number, nothing is saved.
                If bNodesOK = False Then Exit Sub
            Next

            '''''''' Save from _lstFunctions
            For lCount = 0 To _lstFunctions.Count - 1
                objFunction = CType(_lstFunctions.GetByIndex(lCount), LANTAVIA.Entities.cls_Function)

                ' Deleted records are not in the tree, so SortNumbers never renumbered them; with
                ' 4 live nodes and 2 deleted records, the deleted ones get 5 and 6.
                If objFunction._IsDeleted = True Then
                    'get max value of sorting position ie one greater than count of existing nodes
                    _iNodeCounter = _iNodeCounter + 1
                    objFunction.SortingPosition = _iNodeCounter
                End If

                ' The key is SortingPosition, and assigning a key that already exists replaces the
                ' earlier entry, so every record needs a distinct position to be kept.
                lstFunctionsByPosition.Item(objFunction.SortingPosition) = objFunction
            Next

            'now,' order' _lstFunctions by SortingPosition
            If clsFunction.SaveFunctions(lstFunctionsByPosition) = True Then
                Call gchlHandler.MLMsg_Handler("frmFunction_3", MsgBoxStyle.Information)

                ' After a successful save the tree is reloaded, so new records, deleted records
                ' and changed positions are re-read.
                Call LoadFunctions()
            End If

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Numbers the node first and then each child subtree in order, so positions follow a
    ''' depth-first walk of the tree.
    ''' </summary>
    Private Function SortNumbers(ByVal ndeNode As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode) As Boolean
        'Purpose : To populate sort order according to node structure
        Try
            Dim lCount As Integer
            Dim objFunction As LANTAVIA.Entities.cls_Function

            _iNodeCounter += 1
            objFunction = CType(_lstFunctions(ndeNode.Tag), LANTAVIA.Entities.cls_Function)
            objFunction.SortingPosition = _iNodeCounter

            For lCount = 0 To ndeNode.Nodes.Count - 1
                'sort numbers of children
                Dim bNodesOK As Boolean = SortNumbers(CType(ndeNode.Nodes.Item(lCount), LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode))
                ' A failure deep in the tree is passed back up through every recursive call so
                ' that SaveFunctions can stop.
                If bNodesOK = False Then Return False
            Next

            Return True

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An error reports False instead of throwing, which stops numbering and prevents a
            ' save.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Delegates to gcmlCommonFunction.ChangeReadonlyForm, which receives the whole form, so the
    ''' read-only change is applied across the form rather than to one control.
    ''' </summary>
    Private Sub ChangeReadonly(ByVal bMakeReadonly As Boolean)
        Try
            'Call function in CommonLibrary to change all controls to readonly
            Call gcmlCommonFunction.ChangeReadonlyForm(Me, bMakeReadonly)

        Catch ex As Exception
            Call gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

End Class
