Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA_DX_TreeList

Public Class frmFunctionGroup
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

#Region "Global and form declaration"
    ' Declare an instance of a typFunctionGroup for this entry form
    Friend Property FunctionGroup() As TB_FunctionGroup
        Get
            Return _typFunctionGroup
        End Get
        Set(ByVal value As TB_FunctionGroup)
            _typFunctionGroup = value
        End Set
    End Property
    Private _typFunctionGroup As TB_FunctionGroup

    ''' <summary>
    ''' Scratch record used only to compare screen values in ShouldContinueWithoutSave.
    ''' </summary>
    Private _typNewFunctionGroup As TB_FunctionGroup

    Private _eMode As enumFormOpeningMode
    Public Property Mode() As enumFormOpeningMode
        Get
            Return _eMode
        End Get
        Set(ByVal value As enumFormOpeningMode)
            _eMode = value

            Dim sLowerWeb As String = ""
            Dim sUpperWeb As String = ""
            ' The web flag must already be set when Mode is assigned, or the name and caption lack
            ' the "Web" part. Example: a web group in EDIT mode gives Name
            ' "frmWebFunctionGroup_Edit" and caption "Web Function Group - Edit".
            If _bIsWebGroup Then
                sUpperWeb = "Web "
                sLowerWeb = "Web"
            End If

            ' Sets the MDI form caption to show the current form opening mode
            Select Case _eMode
                Case enumFormOpeningMode.EDIT
                    Me.Name = "frm" + sLowerWeb + "FunctionGroup_Edit"
                    Me.Text = sUpperWeb + "Function Group - Edit"

                Case enumFormOpeningMode.READONLY
                    Me.Name = "frm" + sLowerWeb + "FunctionGroup_View"
                    Me.Text = sUpperWeb + "Function Group - View"

                    ' Sets the form to readonly (only paints read-only fields if required)
                    ChangeReadonly(True)

                ' Any mode other than EDIT and READONLY, INSERT included, takes this branch.
                Case Else
                    Me.Name = "frm" + sLowerWeb + "FunctionGroup_Entry"
                    Me.Text = sUpperWeb + "Function Group - Entry"

                    ' Disables the browsing button on a new entry, making the textbox fully enabled
                    DisableBrowsing()
            End Select
        End Set
    End Property

    Private _bIsInTreeList As Boolean = False
    ''' <summary>
    ''' Maps function ID to node for the LANTAVIA tree. It is used to tick saved functions, to copy
    ''' ancestors into the client tree and to clear all ticks.
    ''' </summary>
    Private _hstNodes As New Hashtable()
    ''' <summary>
    ''' Maps client function IDs to their nodes, plus LANTAVIA IDs to the ancestor copies made in the
    ''' client tree.
    ''' </summary>
    Private _hstClientNodes As New Hashtable()

    Private _lLockTypeID As Long

    'Security.
    'This will work out if the user is using this form to set up an LANTAVIA or LANTAVIAWeb user group
    Private _bIsWebGroup As Boolean
    Public Property IsWebGroup() As Boolean
        Get
            Return _bIsWebGroup
        End Get
        Set(ByVal value As Boolean)
            _bIsWebGroup = value
        End Set
    End Property


    ''' <summary>
    ''' The before lists hold what was loaded. The after lists are rebuilt from the screen before
    ''' each save or close check.
    ''' </summary>
    Private _lstFunctionsBefore As New List(Of Long)
    Private _lstFunctionsAfter As New List(Of Long)
    Private _lstUserGroupsBefore As New List(Of Long)
    Private _lstUserGroupsAfter As New List(Of Long)
    Private _bEnableRemoveUserGroup As Boolean = True
    ''' <summary>
    ''' Set only after SaveFunctionGroup has saved the group.
    ''' </summary>
    Private _bSavedChanges As Boolean = False

#End Region

#Region "Form Load/Closing/Refresh"

    Private Sub frmFunctionGroup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The lock type ID read below is needed before any lock call in LoadClassToForm, Closed,
        ' Clear or Save, since all of them pass it.
        Try
            ' Sets the record lock type to the variable
            _lLockTypeID = gtypConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Access, 230, SearchParam_SortByTypes.Description)

            ' Makes SetPanelCollapsed act on the client-functions pane.
            SplitContainer1.CollapsePanel = DevExpress.XtraEditors.SplitCollapsePanel.Panel2

            'Security.
            'These are set based on the group we are adding functions to.
            If Me._bIsWebGroup Then
                'This stops any users being added to web groups.
                Me.pnlAddRemove.Visible = False

                'Web Groups do not have client-defined menus.
                Me.SplitContainer1.SetPanelCollapsed(True)

                txtGroupName.MenuName = "mnuWebFunctionGroup_Listbox"
            End If


            ' Calls an subfunction to do the textbox initialisation
            InitialiseTextBoxes()

            ' Calls an subfunction to do the treelist initialisation
            InitialiseTreeLists()

            ' Must run before LoadClientFunctions, which copies ancestors out of _hstNodes.
            LoadFunctions()

            ' Web groups never build the client tree, so their client pane stays collapsed from
            ' the step above.
            If Me._bIsWebGroup = False Then
                LoadClientFunctions()
            End If

            lblNodeInformation.Visible = gchlHandler.SecurityObject.Permission("")

            'If the user is logged in as a Super user always show client defined functions
            If gchlHandler.SecurityObject.IsSuperUser And Me._bIsWebGroup = False Then
                Me.SplitContainer1.SetPanelCollapsed(False)
            Else
                'Otherwise, see if the user has permission to manage any of the client-defined functions. If they do then show the client defined panel, if no then collapse it.

                If Me._bIsWebGroup = False Then
                    ' For users who are not super users, the pane's visibility depends only on
                    ' whether a row with this code exists.
                    Dim sSQL As String = "SELECT [Code] FROM [Function] WHERE [Code]='mnudwzreport_edit'"

                    Dim dsClient As DataSet = gchlHandler.DatabaseObject.GetDataSet(sSQL)

                    If gchlHandler.DatabaseObject.DatasetIsEmpty(dsClient) = TrueFalseErrorType.FALSE_VALUE Then
                        ' Overrides the uncollapse done inside LoadClientFunctions.
                        Me.SplitContainer1.SetPanelCollapsed(False)
                    Else
                        Me.SplitContainer1.SetPanelCollapsed(True)
                    End If

                    dsClient = Nothing
                End If
            End If

            ' _typFunctionGroup must be assigned before the form loads. A positive ID loads, locks
            ' and displays that record.
            If _typFunctionGroup.ID > 0 Then
                LoadClassToForm(_typFunctionGroup)
            End If

            CanRemove()
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ' Subfunction that does the text boxes initialisation
    Private Sub InitialiseTextBoxes()
        Try
            ' Tells each textbox to use the central handler from this application
            txtGroupName.CentralHandler = gchlHandler

            'Security.
            'This shows doesn't show users on the Web Function Group form
            If Me._bIsWebGroup Then
                txtGroupName.SearchField1Value = 1
            End If

            txtGroupName.DetailsObject = New clsFunctionGroup()
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ' Subfunction that does the tree lists initialisations
    Private Sub InitialiseTreeLists()
        Try
            ' Change the title columns for TreeLists according to user permission
            If Me._bIsWebGroup Then
                tlUserGroup.FormatAndCreateSingleColumn("Web Users")
            Else
                tlUserGroup.FormatAndCreateSingleColumn("User Groups")
            End If

            tlUserGroup.UISettings.ShowIcons = True
            Dim imgcol As DevExpress.Utils.ImageCollection = New frmImageLibrary().imgcol

            ' The state icons scale with the tree font. At 8.25 pt, CInt(1.5 × 8.25) = 12, giving
            ' 12 × 12 images.
            imgcol.ImageSize = New System.Drawing.Size(CInt(1.5 * tlUserGroup.Font.Size), CInt(1.5 * tlUserGroup.Font.Size))
            tlUserGroup.StateImageList = imgcol
            tlUserGroup.TreeLevelWidth = 0

            tlUserGroup.Nodes.Clear()

            tlLANTAVIAFunctions.CanExecuteAction = False
            tlLANTAVIAFunctions.FormatAndCreateSingleColumn("LANTAVIA Functions")
            If Me.Mode = enumFormOpeningMode.READONLY Then
                ' Make tree nodes non-editable
                tlLANTAVIAFunctions.MakeNonEditable()
            Else
                ' Make tree nodes non-editable but still checkable
                tlLANTAVIAFunctions.MakeNonEditableButCheckable()
            End If
            tlLANTAVIAFunctions.OptionsMenu.ShowExpandCollapseItems = True
            tlLANTAVIAFunctions.OptionsView.ShowCheckBoxes = True
            tlLANTAVIAFunctions.OptionsView.CheckBoxStyle = DevExpress.XtraTreeList.DefaultNodeCheckBoxStyle.Check
            tlLANTAVIAFunctions.OptionsView.RootCheckBoxStyle = DevExpress.XtraTreeList.NodeCheckBoxStyle.Check

            tlLANTAVIAFunctions.Nodes.Clear()

            tlClientFunctions.CanExecuteAction = False
            tlClientFunctions.FormatAndCreateSingleColumn("Client-defined Functions")
            If Me.Mode = enumFormOpeningMode.READONLY Then
                ' Make tree nodes non-editable
                tlClientFunctions.MakeNonEditable()
            Else
                ' Make tree nodes non-editable but still checkable
                tlClientFunctions.MakeNonEditableButCheckable()
            End If
            tlClientFunctions.OptionsMenu.ShowExpandCollapseItems = True
            tlClientFunctions.OptionsView.ShowCheckBoxes = True
            tlClientFunctions.OptionsView.CheckBoxStyle = DevExpress.XtraTreeList.DefaultNodeCheckBoxStyle.Check
            tlClientFunctions.OptionsView.RootCheckBoxStyle = DevExpress.XtraTreeList.NodeCheckBoxStyle.Check

            tlClientFunctions.UISettings.CustomForeColour = Color.DarkGreen

            tlClientFunctions.Visible = True
            ' Fills the rest of the right-hand split pane below the tree's top edge.
            tlClientFunctions.Height = SplitContainer1.Panel2.Height - tlClientFunctions.Top
            tlClientFunctions.Width = SplitContainer1.Panel2.Width

            tlClientFunctions.Nodes.Clear()
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    Private Sub frmFunctionGroup_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        Try
            If _eMode = enumFormOpeningMode.EDIT Then
                ' Only EDIT mode with a loaded record took a lock in LoadClassToForm, so only then
                ' is there one to release.
                If _typFunctionGroup.ID > 0 Then
                    ' Unlocks the record that is selected
                    Call DBStructure.clsRecordLock.UnLockRecord(_lLockTypeID, _typFunctionGroup.ID, gtypConnection)
                End If
            End If
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Overrides Sub Refresh()
        Try
            ' Calls the same subfunction as the form load function that does load class to form
            LoadClassToForm(_typFunctionGroup)
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Form Buttons: Clear/Save/Exit/Browse in detail level"

    ' Handles the Exit button click event
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ' Handles the Browse button in detail level
    Private Sub btnBrowseFunctionGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseFunctionGroup.Click
        Try
            ' Shows the listbox of user group in which user could pick a group to work on
            txtGroupName.LookupCode(True)
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            ' Saves the current function group
            SaveFunctionGroup()
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        Try
            ' Unlock record when click on clear button
            If Me._eMode = enumFormOpeningMode.EDIT Then
                ' Release the lock first, because ClearFunctionGroupDetail sets the ID to 0 and
                ' the record could no longer be identified.
                If _typFunctionGroup.ID > 0 Then
                    DBStructure.clsRecordLock.UnLockRecord(_lLockTypeID, _typFunctionGroup.ID, gtypConnection)
                End If
            End If
            ' Clears the function group detail
            ClearFunctionGroupDetail(True)
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "User Group/User Section"
    Private Sub btnAddUserGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddUserGroup.Click
        Try
            Dim frmListbox As frmUserGroup_ListBox = CType(gchlHandler.ApplicationObject.GetForm("mnuusergroup_listbox"), frmUserGroup_ListBox)

            Dim dlgResult As DialogResult = frmListbox.ShowDialog(Me)

            If dlgResult = Windows.Forms.DialogResult.OK Then
                Dim eResult As TrueFalseErrorType = IsUserGroupBelongToFunctionGroup(frmListbox.ID)

                ' Duplicates are not added, and an Error_Occurred result adds nothing either.
                If eResult = TrueFalseErrorType.FALSE_VALUE Then
                    Dim NodeParams(0) As Object
                    NodeParams(0) = frmListbox.Code
                    Dim trvNode As New LANTAVIA_DX_TreeListNode()
                    ' User groups are always appended at the root, which keeps this tree flat.
                    ' Remove and the duplicate check rely on that by looking only at top-level
                    ' nodes.
                    trvNode = CType(tlUserGroup.AppendNode(NodeParams, -1), LANTAVIA_DX_TreeListNode)
                    trvNode.StateImageIndex = 26
                    trvNode.Tag = frmListbox.ID
                    trvNode.CheckState = System.Windows.Forms.CheckState.Unchecked
                End If
                CanRemove()
            End If
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnRemoveUserGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveUserGroup.Click
        Try
            With tlUserGroup
                If .FocusedNode Is Nothing = False Then
                    ' The index is taken among top-level nodes only, matching the flat layout
                    ' built by Add and LoadUserGroups.
                    .Nodes.RemoveAt(.GetNodeIndex(.FocusedNode))
                End If
            End With
            CanRemove()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

#Region "Form components"

    Private Sub txtGroupName_ID_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtGroupName.ID_Changed
        Try
            ' A zero ID is ignored. Clearing the lookup therefore does not reload, and the reset
            ' to 0 after a failed lock does not loop back here.
            If txtGroupName.ID = 0 Then
                Exit Sub
            End If

            ' Assigns the function group ID to the form variable
            _typFunctionGroup.ID = txtGroupName.ID

            LoadClassToForm(_typFunctionGroup)
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub tlLANTAVIAFunctions_AfterCheckNode(ByVal sender As Object, ByVal e As DevExpress.XtraTreeList.NodeEventArgs) Handles tlLANTAVIAFunctions.AfterCheckNode, tlClientFunctions.AfterCheckNode
        Try
            ' The down pass copies the clicked node's state to every descendant. The up pass then
            ' recomputes each ancestor from its direct children.
            SetCheckState_Children(e.Node)
            SetCheckState_Parent(e.Node)
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub tlUserGroup_FocusedNodeChanged(ByVal sender As Object, ByVal e As DevExpress.XtraTreeList.FocusedNodeChangedEventArgs) Handles tlUserGroup.FocusedNodeChanged
        Try
            CanRemove()
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Load/Save/Clear Function"

    Private Sub LoadFunctions()
        Try
            ' Refreshes the parent prompt lists
            _hstNodes.Clear()

            Dim sortedFunctionsList As SortedList

            'Security.
            'If this form is used to set up LANTAVIA web users then only take the school functions
            If Me._bIsWebGroup Then
                sortedFunctionsList = clsFunction.GetFunctions(enumFunctionType.WEBMENU)
            Else
                sortedFunctionsList = clsFunction.GetFunctions(enumFunctionType.ICSMENU)
            End If

            ' For loop to append the nodes to the treelist
            For Each typFunction As LANTAVIA.Entities.cls_Function In sortedFunctionsList.Values
                Dim NodeParams(0) As Object

                NodeParams(0) = typFunction.Description

                Dim nodeFunction As LANTAVIA_DX_TreeListNode
                If typFunction.ParentID = 0 Then
                    nodeFunction = CType(tlLANTAVIAFunctions.AppendNode(NodeParams, -1), LANTAVIA_DX_TreeListNode)
                Else
                    ' The parent is found by KeyID, so it must come before its children in the
                    ' sorted list's key order.
                    Dim parentNode As LANTAVIA_DX_TreeListNode = CType(tlLANTAVIAFunctions.FindNode(Function(x As DevExpress.XtraTreeList.Nodes.TreeListNode) CType(x, LANTAVIA_DX_TreeListNode).NodeInfo.KeyID = typFunction.ParentID), LANTAVIA_DX_TreeListNode)
                    nodeFunction = CType(tlLANTAVIAFunctions.AppendNode(NodeParams, parentNode), LANTAVIA_DX_TreeListNode)
                End If
                nodeFunction.StateImageIndex = -1
                nodeFunction.Tag = typFunction.ID

                nodeFunction.NodeInfo.KeyID = typFunction.ID
                nodeFunction.NodeInfo.Name = typFunction.Code
                'Security.
                'Set the colour for web functions
                If _bIsWebGroup Then
                    nodeFunction.NodeInfo.ForeColor = clsMenuItemCommon.GetMenuItemForeColor(enumLANTAVIAMenuItemType.WebGroup, False)
                Else
                    nodeFunction.NodeInfo.ForeColor = clsMenuItemCommon.GetMenuItemForeColor(typFunction.Type, False)
                End If

                ' Adds the function to the hashtable
                _hstNodes(typFunction.ID) = nodeFunction
            Next

            tlLANTAVIAFunctions.CollapseAll()
            For i As Integer = 0 To tlLANTAVIAFunctions.Nodes.Count - 1
                tlLANTAVIAFunctions.Nodes(i).Expand(False)
            Next

            tlLANTAVIAFunctions.FocusedNode = tlLANTAVIAFunctions.Nodes(0)
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        tlLANTAVIAFunctions.EndUpdate()
    End Sub

    'This returns the hashtable key of the first key that is found to have the value requested.
    Private Function GetFirstKeyFromValue(ByVal hstHashTable As Hashtable, ByVal oVal As Object) As Long
        Dim ReturnKey As Long = 0
        Try

            Dim de As IDictionaryEnumerator = hstHashTable.GetEnumerator()

            While de.MoveNext()
                Dim diKeyValue As Object = de.Current
                If diKeyValue.Value.Equals(oVal) = True Then
                    ReturnKey = CLng(diKeyValue.Key)
                    Exit While
                End If
            End While

        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return ReturnKey
    End Function

    Private Sub LoadClientFunctions()
        Dim nodeFunction As LANTAVIA_DX_TreeListNode
        Dim trvParent As LANTAVIA_DX_TreeListNode
        Dim trvRelativeParent As LANTAVIA_DX_TreeListNode = Nothing

        Try
            SplitContainer1.SetPanelCollapsed(False)

            ' Refreshes the parent prompt lists
            _hstClientNodes.Clear()

            Dim sortedFunctionsList As SortedList

            sortedFunctionsList = clsFunction.GetFunctions(enumFunctionType.ClientMenu)
            ' For loop to append the nodes to the treelist
            For Each typFunction As LANTAVIA.Entities.cls_Function In sortedFunctionsList.Values
                Dim bUseAppend As Boolean = False

                If typFunction.ParentID = 0 Then
                    bUseAppend = True
                Else
                    'So we get here when the function has a parent and we need to search the list of nodes works as follows:
                    'Start from the immediate parent node.
                    'Climb the tree until we reach a parent node that either has no parent node itself or is already in the HashtableList
                    'In this way we are going to be able to link the child node to the parent node that is in the tree.
                    'However, we do need to also create any missing parents in the HashtableList that we have found but are still not in the tree.
                    Dim lstAncestryToAdd As New List(Of Long)

                    'First go as far up the parent tree as required to attach the node to the menu, and create a child any missing parents
                    trvParent = CType(_hstNodes.Item(typFunction.ParentID), LANTAVIA_DX_TreeListNode)

                    ' Climb the LANTAVIA tree from the function's parent up to its root, recording each
                    ' ancestor's function ID. Example: the LANTAVIA chain 10 > 20 > 30 with ParentID 30
                    ' gives the list [30, 20, 10]. Only _hstNodes is consulted, so a ParentID that
                    ' names no LANTAVIA node leaves the list empty.
                    While trvParent IsNot Nothing
                        ' This is a reverse lookup that scans the whole hashtable, so each
                        ' ancestor costs one pass over all LANTAVIA nodes. It returns 0 when no entry
                        ' matches.
                        Dim lParentID As Long = GetFirstKeyFromValue(_hstNodes, trvParent)
                        lstAncestryToAdd.Add(lParentID)
                        trvParent = CType(trvParent.ParentNode, LANTAVIA_DX_TreeListNode)
                    End While

                    ' Root first, so each missing ancestor is created under the one found or made
                    ' just before it: [30, 20, 10] becomes [10, 20, 30].
                    lstAncestryToAdd.Reverse()

                    trvRelativeParent = Nothing

                    ' Ancestors already copied into the client tree are reused, so client
                    ' functions that share an LANTAVIA branch hang under one copy of it rather than a
                    ' duplicate branch each.
                    For Each lParentIDToAdd As Long In lstAncestryToAdd
                        If _hstClientNodes.ContainsKey(lParentIDToAdd) Then
                            trvRelativeParent = CType(_hstClientNodes.Item(lParentIDToAdd), LANTAVIA_DX_TreeListNode)
                        Else
                            ' Copies the LANTAVIA node's first column value, its description, through a
                            ' late-bound call on the Object held in the hashtable.
                            Dim NodeParams As Object = {_hstNodes.Item(lParentIDToAdd).GetValue(0)}

                            If trvRelativeParent Is Nothing Then
                                trvRelativeParent = CType(tlClientFunctions.AppendNode(NodeParams, -1), LANTAVIA_DX_TreeListNode)
                            Else
                                trvRelativeParent = CType(tlClientFunctions.AppendNode(NodeParams, CType(trvRelativeParent, DevExpress.XtraTreeList.Nodes.TreeListNode)), LANTAVIA_DX_TreeListNode)
                            End If

                            trvRelativeParent.NodeInfo.Name = _hstNodes.Item(lParentIDToAdd).NodeInfo.Name

                            ' The copy is keyed by the LANTAVIA function ID, so _hstClientNodes mixes
                            ' client function IDs with the IDs of these copied ancestors.
                            _hstClientNodes.Item(lParentIDToAdd) = trvRelativeParent
                        End If
                    Next

                    ' Reached when the ancestor list was empty. The function is then shown at the
                    ' client tree root instead.
                    If trvRelativeParent Is Nothing Then
                        MessageBox.Show("Error loading node - " + typFunction.Code + " - " + typFunction.Description + " cannot find parent node. Sorting positions may have become corrupted.")
                        bUseAppend = True
                    End If
                End If

                Dim NodeParams2 As Object = {typFunction.Description}

                If bUseAppend = True Then
                    nodeFunction = CType(tlClientFunctions.AppendNode(NodeParams2, -1), LANTAVIA_DX_TreeListNode)
                Else
                    nodeFunction = CType(tlClientFunctions.AppendNode(NodeParams2, trvRelativeParent), LANTAVIA_DX_TreeListNode)
                End If
                nodeFunction.Tag = typFunction.ID
                nodeFunction.NodeInfo.DocumentType = typFunction.Type
                nodeFunction.NodeInfo.Name = typFunction.Code 'Store the Menu Name in the Node so it can be called later
                'Set the colour for web functions
                If _bIsWebGroup Then
                    nodeFunction.NodeInfo.ForeColor = clsMenuItemCommon.GetMenuItemForeColor(enumLANTAVIAMenuItemType.WebGroup, False)
                Else
                    nodeFunction.NodeInfo.ForeColor = clsMenuItemCommon.GetMenuItemForeColor(typFunction.Type, False)
                End If

                ' Adds the function to the hashtable
                _hstClientNodes(typFunction.ID) = nodeFunction
            Next

            ' The client tree is fully expanded, unlike the LANTAVIA tree, which shows only its first
            ' level.
            tlClientFunctions.ExpandAll()

            ' The client list can be empty, so focus is set only when a node exists.
            If tlClientFunctions.Nodes.Count > 0 Then
                tlClientFunctions.FocusedNode = tlClientFunctions.Nodes(0)
            End If
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            tlClientFunctions.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' ByRef, so the detail read by LoadFunctionGroupDetail lands in the caller's variable, which
    ''' is _typFunctionGroup in every call here.
    ''' </summary>
    Private Sub LoadClassToForm(ByRef typFunctionGroup As Mod_FunctionGroup.TB_FunctionGroup)
        Try
            Dim sGroupLockedBy As String = ""

            ' Loads the function group detail to the typFunctionGroup variable
            Dim typOptions As SearchFunctionGroup_OptionTypes
            typOptions.SearchKey = typFunctionGroup.ID
            typOptions.SearchType = SearchFunctionGroup_Types.ID
            'Security.
            'Added as Web and LANTAVIA Groups share the same table
            Dim eResult As TrueFalseErrorType = Mod_FunctionGroup.LoadFunctionGroupDetail(typFunctionGroup, typOptions)

            If eResult = TrueFalseErrorType.TRUE_VALUE Then
                If _eMode = enumFormOpeningMode.EDIT Then
                    ' Locks the record that is selected
                    Dim iLockRes As Integer = DBStructure.clsRecordLock.CheckLock(_lLockTypeID, typFunctionGroup.ID, False, gtypConnection, sGroupLockedBy, "", 0)

                    Select Case iLockRes
                        ' If there is no lock, lock record and proceed with display
                        Case TrueFalseErrorType.FALSE_VALUE
                            ' If taking the lock fails, the group is dropped and the lookup ID
                            ' reset before anything is shown.
                            If Not DBStructure.clsRecordLock.LockRecord(_lLockTypeID, typFunctionGroup.ID, gtypConnection, typFunctionGroup.Description) Then
                                _typFunctionGroup = Nothing
                                txtGroupName.ID = 0
                                Exit Sub
                            End If

                            ' If record is locked, throw a warning and disable all buttons
                        Case TrueFalseErrorType.TRUE_VALUE
                            ' Locked elsewhere: warn with the holder's name returned by CheckLock,
                            ' make the form read-only and disable removals. The record is
                            ' still displayed.
                            gchlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, sGroupLockedBy)

                            Call ChangeReadonly(True)
                            _bEnableRemoveUserGroup = False

                        Case TrueFalseErrorType.Error_Occurred
                            ' The group is dropped, so no lock is taken that Clear or Closed could not release.
                            _typFunctionGroup = Nothing
                            Exit Sub
                    End Select
                End If

                ' loading class variable to the textboxes
                txtDescription.Text = typFunctionGroup.Description
                ' Only YesNoType.Yes ticks the box. Any other stored value shows the group as
                ' inactive.
                If typFunctionGroup.Active = YesNoType.Yes Then
                    chkActive.Checked = True
                Else
                    chkActive.Checked = False
                End If

                'If the function group name textbox is enabled, set the focus on it (makes sure buttons don't get missed on form load)
                With txtGroupName
                    .Text = typFunctionGroup.Code
                    If .Enabled = True And .Visible = True Then
                        .Focus()
                    End If

                    ' Puts the caret after the name.
                    .SelectionStart = .Text.Length
                    .SelectionLength = .Text.Length
                End With
            End If

            ' A loaded group cannot be swapped through the lookup. Browsing returns only when no
            ' ID is loaded.
            If typFunctionGroup.ID > 0 Then
                DisableBrowsing()
            Else
                EnableBrowsing()
            End If

            'Security.
            'Adjusted to handle the different tables 
            LoadUserGroups()
            ' Ticks are applied after both trees are built, because nodes are found through
            ' _hstNodes and _hstClientNodes.
            LoadFunctionToTreeList(typFunctionGroup.ID)

            tlLANTAVIAFunctions.CollapseAll()

            tlLANTAVIAFunctions.CanExpand = True
            For i As Integer = 0 To tlLANTAVIAFunctions.Nodes.Count - 1
                tlLANTAVIAFunctions.Nodes(i).Expand(False)
            Next

            tlLANTAVIAFunctions.FocusedNode = tlLANTAVIAFunctions.Nodes(0)

            CanRemove()

        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub LoadUserGroups()
        Try
            Dim dsData As DataSet
            Dim typSearchOptions As SearchUserGroup_FunctionGroup_OptionTypes
            tlUserGroup.Nodes.Clear()
            _lstUserGroupsBefore.Clear()
            typSearchOptions.SearchKey = _typFunctionGroup.ID

            'Security.
            'Use the web users table if we are setting up or removing web functions
            'Otherwise, use the normal LANTAVIA user group and function group tables
            If Me._bIsWebGroup Then
                typSearchOptions.SearchType = SearchUserGroup_FunctionGroup_Types.FunctionGroup
                ' Aliasing UserName as Code gives both branches the same ID and Code columns,
                ' which are read below.
                Dim strSQL As String = "SELECT ID, UserName AS Code FROM [WebUser] WHERE FunctionGroupID = " & _typFunctionGroup.ID
                dsData = gdbcConnector.GetDataSet(strSQL)
            Else
                typSearchOptions.SearchType = SearchUserGroup_FunctionGroup_Types.FunctionGroup
                dsData = Mod_UserGroup_FunctionGroup.GetUserGroup_FunctionGroupDetail(typSearchOptions)
            End If


            Dim iDatasetEmpty As TrueFalseErrorType
            iDatasetEmpty = gdbcConnector.DatasetIsEmpty(dsData)

            ' An empty dataset is normal and adds nothing. Only Error_Occurred is reported.
            If iDatasetEmpty <> TrueFalseErrorType.Error_Occurred Then
                ' Only add user groups when some belong to this function group
                If iDatasetEmpty = TrueFalseErrorType.FALSE_VALUE Then
                    Dim tbl As DataTable = dsData.Tables(0)
                    Dim li As Long
                    For li = 0 To tbl.Rows.Count - 1
                        ' Add the usergroup into the treelist
                        Dim NodeParams() As Object = {tbl.Rows(li)("Code")}
                        Dim trvNode As LANTAVIA_DX_TreeListNode = CType(tlUserGroup.AppendNode(NodeParams, -1), LANTAVIA_DX_TreeListNode)
                        trvNode.StateImageIndex = 26
                        trvNode.Tag = tbl.Rows(li)("ID")
                        trvNode.CheckState = System.Windows.Forms.CheckState.Unchecked

                        ' The before lists are the baseline for the diffs in SaveFunctionGroup and
                        ' ShouldContinueWithoutSave. ClearFunctionGroupDetail empties them, and this
                        ' sub also empties the user-group list before it reloads.
                        _lstUserGroupsBefore.Add(CType(tbl.Rows(li)("ID"), Long))
                    Next
                    tbl = Nothing
                End If
            Else
                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            CanRemove()
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Function LoadFunctionToTreeList(Optional ByVal FunctionGroupID As Long = 0) As Boolean
        Try
            Dim dsFunctionGroup As DataSet = GetFunction_FunctionGroupDetail(FunctionGroupID)

            Dim iDatasetEmpty As TrueFalseErrorType = gdbcConnector.DatasetIsEmpty(dsFunctionGroup)

            If iDatasetEmpty <> TrueFalseErrorType.Error_Occurred Then
                If iDatasetEmpty = TrueFalseErrorType.TRUE_VALUE Then
                    ' Exits if no parameter inserted to function group
                    Exit Function
                End If

                ' As long as there is parameters inserted to function group
                ' Goes through the dataset and, if the function ID match with any ID in the hashtable
                Dim i As Integer
                Dim NodeChild As LANTAVIA_DX_TreeListNode
                Dim NodeParent As LANTAVIA_DX_TreeListNode
                ' Each row is looked up in the LANTAVIA map first, so an ID present in both maps
                ' resolves to the LANTAVIA tree node.
                For i = 0 To dsFunctionGroup.Tables(0).Rows.Count - 1
                    With dsFunctionGroup.Tables(0).Rows(i)
                        ' Make sure the node is able to returned
                        NodeParent = CType(_hstNodes(.Item("FunctionID")), LANTAVIA_DX_TreeListNode)

                        ' If the nodez is client then we search the client hashtable
                        If NodeParent Is Nothing Then
                            NodeParent = CType(_hstClientNodes(.Item("FunctionID")), LANTAVIA_DX_TreeListNode)
                        End If

                        ' Rows whose function is in neither tree are skipped and do not enter the
                        ' baseline.
                        If NodeParent Is Nothing Then
                            Continue For
                        End If

                        If .Item("Checked") = YesNoType.Yes Then
                            NodeParent.CheckState = System.Windows.Forms.CheckState.Checked
                        Else
                            NodeParent.CheckState = System.Windows.Forms.CheckState.Unchecked
                        End If

                        ' Make sure all parent nodes are checked too
                        Dim eCheckState As CheckState = NodeParent.CheckState
                        ' Bring the parent in line with its children. Any child that differs from
                        ' this node makes the parent Indeterminate; otherwise the parent takes
                        ' this node's state. Example: one child ticked and one unticked gives
                        ' Indeterminate.
                        If Not NodeParent.ParentNode Is Nothing Then
                            Dim bInterrupted As Boolean = False
                            NodeChild = CType(NodeParent.ParentNode, LANTAVIA_DX_TreeListNode)
                            Dim j As Integer
                            For j = 0 To NodeChild.Nodes.Count - 1
                                If Not NodeChild.Nodes(j).CheckState = eCheckState Then
                                    SetTickedValue(NodeChild, CheckState.Indeterminate)

                                    bInterrupted = True

                                    Exit For
                                End If
                            Next
                            If bInterrupted = False Then
                                SetTickedValue(NodeChild, eCheckState)
                            End If
                        End If

                        ' Every matched row enters the baseline, whatever its Checked value.
                        _lstFunctionsBefore.Add(CType(dsFunctionGroup.Tables(0).Rows(i)("FunctionID"), Long))
                    End With

                Next
            Else
                gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sets the node, then recomputes each ancestor up to the root. Indeterminate is passed
    ''' straight up without looking at siblings, so one part-ticked node makes every ancestor
    ''' part-ticked.
    ''' </summary>
    Private Sub SetTickedValue(ByVal ndeNode As LANTAVIA_DX_TreeListNode, ByVal eCheckState As CheckState)
        Try
            ndeNode.CheckState = eCheckState

            Dim bInterrupted As Boolean

            If Not ndeNode.ParentNode Is Nothing Then
                Dim trvNode As LANTAVIA_DX_TreeListNode = CType(ndeNode.ParentNode, LANTAVIA_DX_TreeListNode)

                Dim newCheckState As CheckState

                If eCheckState = CheckState.Indeterminate Then
                    newCheckState = CheckState.Indeterminate
                Else
                    Dim i As Integer
                    For i = 0 To trvNode.Nodes.Count - 1
                        If Not trvNode.Nodes(i).CheckState = eCheckState Then
                            newCheckState = CheckState.Indeterminate

                            bInterrupted = True

                            Exit For
                        End If
                    Next

                    If bInterrupted = False Then
                        newCheckState = eCheckState
                    End If
                End If

                SetTickedValue(CType(ndeNode.ParentNode, LANTAVIA_DX_TreeListNode), newCheckState)
            End If
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub SaveFunctionGroup()
        Try
            If _eMode = enumFormOpeningMode.EDIT Then
                Dim iLockRes As Integer = DBStructure.clsRecordLock.CheckLock(_lLockTypeID, _typFunctionGroup.ID, True, gtypConnection, "", "", 0)

                ' In EDIT mode nothing is saved unless CheckLock returns TRUE_VALUE.
                If iLockRes <> TrueFalseErrorType.TRUE_VALUE Then
                    ' If the record is not locked, show an error and stop
                    gchlHandler.MLMsg_Handler("stdNotLockedError", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
            End If

            Dim bResult As Boolean

            ' Saves the record if save successfully on the form to class
            bResult = SaveFormToClass()

            Dim bSuccess As Boolean
            ' EDIT sends only the differences. INSERT sends the whole record with its FunctionID
            ' and UserGroupID arrays.
            If bResult = True Then
                ' Let user to define the mode of save function group
                Select Case _eMode
                    ' If edit mode is specified then update the function group
                    Case enumFormOpeningMode.EDIT
                        ' Only the differences go to the update. Example: before {3, 5, 8} and
                        ' after {5, 8, 9} give add {9} and delete {3}. With an empty before list
                        ' every after ID is an add, because All is True on an empty sequence.
                        Dim lstUserGroupsAdd As List(Of Long) = _lstUserGroupsAfter.Where(Function(x) _lstUserGroupsBefore.All(Function(y) x <> y)).ToList
                        Dim lstUserGroupsDel As List(Of Long) = _lstUserGroupsBefore.Where(Function(x) _lstUserGroupsAfter.All(Function(y) x <> y)).ToList
                        Dim lstFunctionsAdd As List(Of Long) = _lstFunctionsAfter.Where(Function(x) _lstFunctionsBefore.All(Function(y) x <> y)).ToList
                        Dim lstFunctionsDel As List(Of Long) = _lstFunctionsBefore.Where(Function(x) _lstFunctionsAfter.All(Function(y) x <> y)).ToList

                        bSuccess = Mod_FunctionGroup.UpdateFunctionGroup(_typFunctionGroup, lstUserGroupsAdd, lstUserGroupsDel, lstFunctionsAdd, lstFunctionsDel)

                        ' If record saved successfully then unlock record and clear form
                        If bSuccess = True Then
                            DBStructure.clsRecordLock.UnLockRecord(_lLockTypeID, _typFunctionGroup.ID, gtypConnection)

                            ClearFunctionGroupDetail(True)
                        End If

                        ' If insert mode is specified then insert the function group
                    Case enumFormOpeningMode.INSERT
                        bSuccess = Mod_FunctionGroup.InsertFunctionGroup(_typFunctionGroup)

                        ' If record saved successfully then clear form
                        If bSuccess = True Then
                            ClearFunctionGroupDetail(True)
                        End If
                End Select

            End If

            ' Sets the focus on function group name textbox
            With txtGroupName
                If .Enabled = True And .Visible = True Then
                    .Focus()
                End If
            End With

            If bResult = True AndAlso bSuccess = True Then
                ' Set before Close so that FormClosing skips the unsaved-changes prompt.
                _bSavedChanges = True

                Me.Close()
            End If
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ' Subfunction to save form to class
    Private Function SaveFormToClass() As Boolean
        Dim bResult As Boolean = False
        Try
            ' A blank or all-space name stops the save with a message and returns False.
            If txtGroupName.Text.Trim = "" Then
                gchlHandler.MLMsg_Handler("frmFunctionGroup_1", MsgBoxStyle.Exclamation)
                txtGroupName.Focus()

                Exit Function
            Else
                If _eMode = enumFormOpeningMode.EDIT Then
                    ' EDIT needs a loaded group, so an ID below 1 stops the save.
                    If _typFunctionGroup.ID < 1 Then
                        ' Show error message if no function group is selected in EDIT mode
                        gchlHandler.MLMsg_Handler("frmFunctionGroup_2", MsgBoxStyle.Exclamation)
                        txtGroupName.Focus()

                        Exit Function
                    End If
                End If
                With _typFunctionGroup
                    ' Assign values from form textbox to class variables
                    .Code = txtGroupName.Text.Trim
                    .Description = txtDescription.Text.Trim
                    ' Forces a new record even if an ID was left over from a lookup.
                    If _eMode = enumFormOpeningMode.INSERT Then .ID = 0
                    .Notes = ""
                    If chkActive.Checked = True Then
                        .Active = YesNoType.Yes
                    Else
                        .Active = YesNoType.No
                    End If

                    'Security. 
                    'Set the web flag depending on the group being edited
                    If Me._bIsWebGroup Then
                        ' Non-web groups keep IsWebGroup as loaded.
                        .IsWebGroup = YesNoType.Yes
                    End If

                    ' CollectAllSelectedFunction appends to _lstFunctionsAfter, so the list must
                    ' be emptied before each rebuild.
                    _lstFunctionsAfter.Clear()
                    ' Slot 0 is left at 0, so IDs start at index 1. Example: ticks on 12 and 40
                    ' give FunctionID = {0, 12, 40}.
                    ReDim .FunctionID(0)
                    For i As Integer = 0 To tlLANTAVIAFunctions.Nodes.Count - 1
                        bResult = CollectAllSelectedFunction(.FunctionID, tlLANTAVIAFunctions.Nodes(i))
                        If bResult = False Then
                            Exit Function
                        End If
                    Next

                    For i As Integer = 0 To tlClientFunctions.Nodes.Count - 1
                        bResult = CollectAllSelectedFunction(.FunctionID, tlClientFunctions.Nodes(i))
                        If bResult = False Then
                            Exit Function
                        End If
                    Next

                    _lstUserGroupsAfter.Clear()
                    ' Same layout as FunctionID: user groups 4, 7 and 9 give {0, 4, 7, 9}. Tags
                    ' are read back as Long, so every node in tlUserGroup must carry a numeric ID
                    ' tag.
                    ReDim .UserGroupID(0)
                    For i As Integer = 0 To tlUserGroup.Nodes.Count - 1
                        ReDim Preserve .UserGroupID(UBound(.UserGroupID) + 1)
                        .UserGroupID(UBound(.UserGroupID)) = CLng(tlUserGroup.Nodes(i).Tag)

                        _lstUserGroupsAfter.Add(CLng(tlUserGroup.Nodes(i).Tag))
                    Next
                End With
            End If

            bResult = True
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Read-only mode still leaves the browse button enabled, so another group can be looked up.
    ''' </summary>
    Private Sub ChangeReadonly(ByVal bMakeReadonly As Boolean)
        Try
            ' Disables everything on the current form
            DBStructure.clsCommonFunctions.ChangeReadonlyForm(Me, bMakeReadonly, gtypConnection)

            If bMakeReadonly = True Then
                ' Disables the field's textbox due to readonly mode
                DBStructure.clsCommonFunctions.ChangeReadonlyTextbox(txtGroupName, False, gtypConnection)

                ' Enables the searching button so that user still could able to search function groups under readonly mode
                btnBrowseFunctionGroup.Enabled = True
            End If
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ' Subfunction to clear all function group detail
    Private Sub ClearFunctionGroupDetail(ByVal bClearFunctionGroupName As Boolean)
        Try
            ' Clears the textboxes
            If bClearFunctionGroupName Then
                ' With False, the name and ID are kept, so browsing stays disabled for the loaded
                ' group.
                txtGroupName.Text = ""
                _typFunctionGroup.ID = 0
            End If
            txtDescription.Text = ""
            ' Matches the designer default for a new group.
            chkActive.Checked = True

            Dim li As Long
            Dim tvnNode As LANTAVIA_DX_TreeListNode

            ' Unchecked all function inside the treeview
            For Each li In _hstNodes.Keys
                ' Unticking goes through the maps rather than the trees. Both trees, including
                ' copied ancestors, are reset while their structure stays.
                tvnNode = CType(_hstNodes.Item(li), LANTAVIA_DX_TreeListNode)
                tvnNode.CheckState = CheckState.Unchecked
            Next
            For Each li In _hstClientNodes.Keys
                tvnNode = CType(_hstClientNodes.Item(li), LANTAVIA_DX_TreeListNode)
                tvnNode.CheckState = CheckState.Unchecked
            Next

            With tlUserGroup
                .Nodes.Clear()
            End With

            If _typFunctionGroup.ID > 0 Then
                DisableBrowsing()
            Else
                EnableBrowsing()
            End If

            CanRemove()
            _lstFunctionsBefore.Clear()
            _lstFunctionsAfter.Clear()
            _lstUserGroupsBefore.Clear()
            _lstUserGroupsAfter.Clear()
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    'Goes recursive through all the child nodes....
    Private Function CollectAllSelectedFunction(ByRef lFunctionID() As Long, ByVal trvParentNode As LANTAVIA_DX_TreeListNode) As Boolean
        Try
            With trvParentNode
                Select Case .CheckState
                    Case CheckState.Checked
                        'Add the checked code
                        ReDim Preserve lFunctionID(UBound(lFunctionID) + 1)
                        lFunctionID(UBound(lFunctionID)) = CType(.Tag, Long)

                        _lstFunctionsAfter.Add(CType(.Tag, Long))
                    Case CheckState.Indeterminate
                        ' A part-ticked node is stored only for web groups or when its code ends
                        ' in "parameters" in any letter case. Otherwise only fully ticked nodes
                        ' are saved.
                        If _bIsWebGroup OrElse .NodeInfo.Name.ToLower.EndsWith("parameters") Then
                            'Add the indeterminate code
                            ReDim Preserve lFunctionID(UBound(lFunctionID) + 1)
                            lFunctionID(UBound(lFunctionID)) = CType(.Tag, Long)

                            _lstFunctionsAfter.Add(CType(.Tag, Long))
                        End If
                    Case Else
                        'if unchecked don't do anything
                End Select

                Dim iNodeCount As Integer = .Nodes.Count

                Dim i As Integer
                For i = 0 To iNodeCount - 1
                    ' Children are visited whatever this node's state, so ticked descendants of an
                    ' unticked or part-ticked node are still collected. The return values of these
                    ' recursive calls are not checked.
                    CollectAllSelectedFunction(lFunctionID, CType(.Nodes(i), LANTAVIA_DX_TreeListNode))
                Next
            End With

            ' Reached only without an exception. When one occurs the function returns False, and
            ' SaveFormToClass stops.
            CollectAllSelectedFunction = True
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Exit Function
        End Try
    End Function

    Private Function IsFunctionBelongToGroup(ByVal lFunctionID As Long) As TrueFalseErrorType
        Try
            For i As Integer = 0 To tlLANTAVIAFunctions.Nodes.Count - 1
                If tlLANTAVIAFunctions.Nodes(i).Tag = lFunctionID Then
                    Return TrueFalseErrorType.TRUE_VALUE
                End If
            Next

            Return TrueFalseErrorType.FALSE_VALUE
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return TrueFalseErrorType.Error_Occurred
        End Try
    End Function


    ''' <summary>
    ''' Checks top-level nodes only, which covers the whole flat user-group tree.
    ''' </summary>
    Private Function IsUserGroupBelongToFunctionGroup(ByVal _UserGroupID As Long) As TrueFalseErrorType
        Try
            For i As Integer = 0 To tlUserGroup.Nodes.Count - 1
                If tlUserGroup.Nodes(i).Tag = _UserGroupID Then
                    Return TrueFalseErrorType.TRUE_VALUE
                End If
            Next

            Return TrueFalseErrorType.FALSE_VALUE
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return TrueFalseErrorType.Error_Occurred
        End Try
    End Function


    Private Sub DisableBrowsing()
        Try
            With txtGroupName
                ' 104 + 232 = 336 lines the name box up with the description box once the browse
                ' button is hidden.
                .Width = 232
            End With
            btnBrowseFunctionGroup.Visible = False
            btnBrowseFunctionGroup.Enabled = False
            txtGroupName.SuppressLookup = True
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub EnableBrowsing()
        Try
            ' In INSERT mode browsing stays off, so a new entry cannot pick an existing group.
            If _eMode <> enumFormOpeningMode.INSERT Then
                With txtGroupName
                    ' 104 + 200 = 304 leaves room for the browse button at 311.
                    .Width = 200
                End With
                btnBrowseFunctionGroup.Visible = True
                btnBrowseFunctionGroup.Enabled = True
                txtGroupName.SuppressLookup = False
            End If
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub CanRemove()
        Try
            ' Remove needs a focused user group, a mode other than READONLY, and
            ' _bEnableRemoveUserGroup set. Or evaluates all three operands.
            If tlUserGroup.FocusedNode Is Nothing Or _eMode = enumFormOpeningMode.READONLY Or _bEnableRemoveUserGroup = False Then
                btnRemoveUserGroup.Enabled = False
            Else
                btnRemoveUserGroup.Enabled = True
            End If
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Every descendant, at any depth, takes the clicked node's state.
    ''' </summary>
    Private Sub SetCheckState_Children(ByVal tnNode As LANTAVIA_DX_TreeListNode)
        Try
            For Each trvChild As LANTAVIA_DX_TreeListNode In tnNode.Nodes
                trvChild.CheckState = tnNode.CheckState
                If trvChild.Nodes.Count > 0 Then
                    SetCheckState_Children(trvChild)
                End If
            Next
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub SetCheckState_Parent(ByVal tnNode As LANTAVIA_DX_TreeListNode)

        Try
            If IsNothing(tnNode.ParentNode) Then
                Exit Sub
            End If

            Dim iNodeCount As Integer = tnNode.ParentNode.Nodes.Count

            ' The parent is Checked when all its children are Checked, Unchecked when all are
            ' Unchecked, and Indeterminate otherwise. Example: three children with two ticked give
            ' Indeterminate. The call then recurses up to the root.
            If iNodeCount = (From x In tnNode.ParentNode.Nodes
                             Where x.CheckState = CheckState.Checked).Count Then
                tnNode.ParentNode.CheckState = CheckState.Checked
            Else
                If iNodeCount = (From x In tnNode.ParentNode.Nodes
                                 Where x.CheckState = CheckState.Unchecked).Count Then
                    tnNode.ParentNode.CheckState = CheckState.Unchecked
                Else
                    tnNode.ParentNode.CheckState = CheckState.Indeterminate
                End If
            End If

            SetCheckState_Parent(tnNode.ParentNode)
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Sub Functions_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tlLANTAVIAFunctions.MouseMove, tlClientFunctions.MouseMove
        Try
            Dim hi As DevExpress.XtraTreeList.TreeListHitInfo
            hi = CType(sender, LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList).CalcHitInfo(New Point(e.X, e.Y))

            ' Show the function's tooltip
            If hi.HitInfoType = CType(12, DevExpress.XtraTreeList.HitInfoType) Then
                ' Hovering over a node shows its code in lblNodeInformation, and the text stays
                ' after the pointer leaves.
                lblNodeInformation.Text = CType(hi.Node, LANTAVIA_DX_TreeListNode).NodeInfo.Name
            End If
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub SplitContainer2_SplitterMoved(ByVal sender As System.Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles SplitContainer2.SplitterMoved
        Try
            ' Keeps the label starting at the right-hand pane's edge when the splitter moves.
            lblNodeInformation.Left = SplitContainer2.Panel1.Width
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    Private Function ShouldContinueWithoutSave() As Boolean
        Try
            Dim bChangesMade As Boolean = False

            If _eMode = enumFormOpeningMode.READONLY Then
                Return True
            End If

            With _typFunctionGroup
                If .ID = 0 Then
                    ' A new group is treated as active here, and this changes _typFunctionGroup
                    ' itself.
                    .Active = YesNoType.Yes
                End If

                ' This rebuild must stay in step with SaveFormToClass. Otherwise the
                ' unsaved-changes check compares a different set from the one a save would write.
                _lstFunctionsAfter.Clear()
                ReDim .FunctionID(0)
                For i As Integer = 0 To tlLANTAVIAFunctions.Nodes.Count - 1
                    CollectAllSelectedFunction(.FunctionID, tlLANTAVIAFunctions.Nodes(i))
                Next

                For i As Integer = 0 To tlClientFunctions.Nodes.Count - 1
                    CollectAllSelectedFunction(.FunctionID, tlClientFunctions.Nodes(i))
                Next

                _lstUserGroupsAfter.Clear()
                ReDim .UserGroupID(0)
                For i As Integer = 0 To tlUserGroup.Nodes.Count - 1
                    ReDim Preserve .UserGroupID(UBound(.UserGroupID) + 1)
                    .UserGroupID(UBound(.UserGroupID)) = CLng(tlUserGroup.Nodes(i).Tag)

                    _lstUserGroupsAfter.Add(CLng(tlUserGroup.Nodes(i).Tag))
                Next
            End With

            Dim lstUserGroupsAdd As List(Of Long) = _lstUserGroupsAfter.Where(Function(x) _lstUserGroupsBefore.All(Function(y) x <> y)).ToList
            Dim lstUserGroupsDel As List(Of Long) = _lstUserGroupsBefore.Where(Function(x) _lstUserGroupsAfter.All(Function(y) x <> y)).ToList
            Dim lstFunctionsAdd As List(Of Long) = _lstFunctionsAfter.Where(Function(x) _lstFunctionsBefore.All(Function(y) x <> y)).ToList
            Dim lstFunctionsDel As List(Of Long) = _lstFunctionsBefore.Where(Function(x) _lstFunctionsAfter.All(Function(y) x <> y)).ToList

            If _eMode = enumFormOpeningMode.INSERT Then
                ' In INSERT mode a change is any non-blank name or description, or any function or
                ' user-group difference. The Active box is not considered.
                If txtGroupName.Text.Trim <> "" Or txtDescription.Text.Trim <> "" Or lstUserGroupsAdd.Count > 0 Or lstUserGroupsDel.Count > 0 Or lstFunctionsAdd.Count > 0 Or lstFunctionsDel.Count > 0 Then
                    bChangesMade = True
                Else
                    bChangesMade = False
                End If
            ElseIf _eMode = enumFormOpeningMode.EDIT Then
                ' _typNewFunctionGroup is only a scratch copy of the screen values. It is compared
                ' field by field against the loaded record.
                With _typNewFunctionGroup
                    .Code = txtGroupName.Text.Trim
                    .Description = txtDescription.Text.Trim
                    If chkActive.Checked = True Then
                        .Active = YesNoType.Yes
                    Else
                        .Active = YesNoType.No
                    End If
                    'We don't need to handle the userGroup as they all have the same web flag
                    If _bIsWebGroup Then
                        .IsWebGroup = YesNoType.Yes
                    End If

                    If _typNewFunctionGroup.Code <> _typFunctionGroup.Code Or _typNewFunctionGroup.Description <> _typFunctionGroup.Description Or _typNewFunctionGroup.Active <> _typFunctionGroup.Active Or
                        _typNewFunctionGroup.IsWebGroup <> _typFunctionGroup.IsWebGroup Or lstUserGroupsAdd.Count <> 0 Or lstUserGroupsDel.Count <> 0 Or lstFunctionsAdd.Count <> 0 Or lstFunctionsDel.Count <> 0 Then
                        bChangesMade = True
                    Else
                        bChangesMade = False
                    End If
                End With
            End If

            If bChangesMade = True Then
                Dim eResponse As MsgBoxResult = gchlHandler.MLMsg_Handler("frmFunctionGroup_8", MsgBoxStyle.YesNo + MsgBoxStyle.Question)

                ' Only an explicit No keeps the form open. Yes lets the close go ahead and the
                ' changes are lost.
                If eResponse = MsgBoxResult.No Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If

        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception also returns False, so the form stays open rather than dropping edits.
            Return False
        End Try
    End Function

    Private Sub frmFunctionGroup_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            ' This flag is set once the group is saved, so closing after a save skips the
            ' prompt.
            If _bSavedChanges Then
                Exit Sub
            End If

            If ShouldContinueWithoutSave() = False Then
                ' When the close is cancelled, Closed does not run, so the record lock is kept.
                e.Cancel = True
            End If
        Catch ex As System.Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region
End Class
