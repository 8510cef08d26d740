' Shows the non-hidden functions as a checkbox tree and ticks those a chosen user reaches through
' their user groups. On load the tree is built, and _hstNodes maps each function ID to its node.
' When the user box reports a new ID, the permission query runs, every node is unticked, and each
' returned function is ticked. After each tick, SetTickedValue walks up the ancestors: a parent
' becomes Checked or Unchecked when all its children agree, and Indeterminate otherwise. The tree
' must exist before a user is chosen, because ticking finds nodes only through _hstNodes.
Imports CentralHandlerLibrary
Imports LANTAVIA_DX_TreeList
Imports LANTAVIA_DX_Controls
Imports LANTAVIA.Enums

Public Class frmUserPermissions

    ''' <summary>
    ''' Maps function ID to tree node. LoadFunctions fills it, and the reload and clear code read it
    ''' to reach a node from a database ID.
    ''' </summary>
    Private _hstNodes As Hashtable = New Hashtable

    Private Sub frmUserPermissions_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            InitialiseTextboxes()
            InitialiseTreeLists()
            lblNodeInformation.Visible = gchlHandler.SecurityObject.Permission("")

            ' LoadFunctions calls InitialiseTreeLists again, so the tree is emptied and
            ' reformatted there as well.
            LoadFunctions()
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Sub InitialiseTextboxes()
        Try
            txtUserName.CentralHandler = gchlHandler
            ' The box gets the central handler and a clsUser details object;
            ' LoadFunctionToTreeList passes its ID to the permission query.
            txtUserName.DetailsObject = New clsUser
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub InitialiseTreeLists()
        Try
            ' BeginUpdate/EndUpdate bracket the clear and reformat so the tree repaints once;
            ' checkboxes are enabled for root nodes as well as child nodes.
            tlFunctions.BeginUpdate()
            tlFunctions.Nodes.Clear()
            tlFunctions.FormatAndCreateSingleColumn("LANTAVIA Functions")
            tlFunctions.OptionsView.ShowCheckBoxes = True
            tlFunctions.OptionsView.CheckBoxStyle = DevExpress.XtraTreeList.DefaultNodeCheckBoxStyle.Check
            tlFunctions.OptionsView.RootCheckBoxStyle = DevExpress.XtraTreeList.NodeCheckBoxStyle.Check
            tlFunctions.EndUpdate()

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    Private Sub LoadFunctions()
        Try
            Dim intCount As Integer
            InitialiseTreeLists()
            ' The map is cleared along with the tree, so no ID still points at a node that has
            ' just been removed.
            _hstNodes.Clear()


            Dim slsFunctions As SortedList = clsFunction.GetFunctions(enumFunctionType.NotHidden)
            ' Each entry is a key/value pair whose Value members are read late-bound. A child can
            ' attach to its parent only if an earlier entry already stored the parent's ID, so the
            ' list's order must place parents first.
            For Each objMenuItem As Object In slsFunctions

                Dim information As Object() = New [Object]() {objMenuItem.Value.Description}
                Dim ndeCurrent As New LANTAVIA_DX_TreeListNode
                Dim ndeParent As LANTAVIA_DX_TreeListNode

                ' ParentID 0 marks a top-level function; passing -1 as the parent appends at root
                ' level.
                If objMenuItem.Value.ParentID = 0 Then  'Has no parent
                    ndeCurrent = tlFunctions.AppendNode(information, -1)
                Else

                    ' A Hashtable gives Nothing for a missing key, which is how an orphan is
                    ' detected; the orphan is kept as a root node rather than dropped.
                    ndeParent = _hstNodes(objMenuItem.Value.ParentID)
                    If IsNothing(ndeParent) Then
                        'Something has gone wrong, just add it to the end col of nodes
                        MessageBox.Show("Error loading node - " & objMenuItem.Value.Code & " - " & objMenuItem.Value.Description & " cannot find parent node. Sorting positions may have become corrupted.")
                        ndeCurrent = tlFunctions.AppendNode(information, -1)

                    Else
                        ndeCurrent = tlFunctions.AppendNode(information, ndeParent)
                    End If
                End If
                ' Name holds the function code, which the mouse-move handler displays; the colour
                ' comes from the item's type.
                ndeCurrent.NodeInfo.Name = objMenuItem.Value.Code
                ndeCurrent.NodeInfo.ForeColor = clsMenuItemCommon.GetMenuItemForeColor(CType(objMenuItem.Value.Type, enumLANTAVIAMenuItemType), False)
                ' Stored after appending, so later children of this function can find it as their
                ' parent.
                _hstNodes(objMenuItem.Value.ID) = ndeCurrent

            Next
            ' After a full collapse, each top-level node is expanded again and the first root
            ' takes focus.
            tlFunctions.CollapseAll()
            Dim intLastRootIndex As Integer = tlFunctions.Nodes.Count - 1
            For intCount = 0 To intLastRootIndex
                tlFunctions.Nodes(intCount).Expand(False)
            Next
            tlFunctions.FocusedNode = tlFunctions.Nodes(0)


        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Function LoadFunctionToTreeList() As Boolean
        Try

            Dim strSQL As String = GetSQL_GetUserPermissions(txtUserName.ID)
            Dim dstResults As DataSet = gdbcConnector.GetDataSet(strSQL)
            ' Every node is unticked first so the previous user's ticks don't carry over. A user
            ' with no rows therefore ends with an all-unticked tree.
            For Each lngID As Long In _hstNodes.Keys
                Dim ndeNode As LANTAVIA_DX_TreeListNode = _hstNodes.Item(lngID)
                ndeNode.CheckState = CheckState.Unchecked
            Next

            Dim enDatasetState As TrueFalseErrorType = gdbcConnector.DatasetIsEmpty(dstResults)
            ' Error_ reports the connector's stored exception. False_ means rows exist, and they
            ' are applied. An empty result matches neither case and leaves the cleared tree.
            Select Case enDatasetState
                Case TrueFalseErrorType.Error_
                    gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False_

                    Dim ndeParent As LANTAVIA_DX_TreeListNode
                    Dim intCount As Integer
                    Dim blnSiblingDiffers As Boolean
                    Dim eCheckState As CheckState

                    ' With the query below, every row's Checked column holds YesNoType.Yes.
                    For intCount = 0 To dstResults.Tables(0).Rows.Count - 1
                        Dim drwFunction As DataRow = dstResults.Tables(0).Rows(intCount)
                        Dim ndeNode As LANTAVIA_DX_TreeListNode = _hstNodes.Item(drwFunction.Item("FunctionID"))

                        ' A function ID with no node is skipped through the Next_Row label. This
                        ' covers hidden functions, because the tree only loads NotHidden ones.
                        If IsNothing(ndeNode) Then GoTo Next_Row

                        If drwFunction.Item("Checked") = YesNoType.Yes Then
                            ' A node already made Indeterminate by its children keeps that state.
                            If Not ndeNode.CheckState = CheckState.Indeterminate Then ndeNode.CheckState = CheckState.Checked
                        Else
                            ndeNode.CheckState = CheckState.Unchecked
                        End If

                        'Deal with parents
                        eCheckState = ndeNode.CheckState
                        ' This node and its siblings are compared against its new state. Any
                        ' mismatch makes the parent Indeterminate; otherwise the parent takes the
                        ' same state. Example: parent P has children A and B, and a row arrives
                        ' for A only. A is Checked while B is still Unchecked, so P becomes
                        ' Indeterminate. If a later row ticks B, all children match and P becomes
                        ' Checked.
                        If Not ndeNode.ParentNode Is Nothing Then
                            blnSiblingDiffers = False
                            ndeParent = ndeNode.ParentNode
                            For intChildrenCount As Integer = 0 To ndeParent.Nodes.Count - 1
                                If Not ndeParent.Nodes.Item(intChildrenCount).CheckState = eCheckState Then
                                    SetTickedValue(ndeParent, CheckState.Indeterminate)
                                    blnSiblingDiffers = True
                                    Exit For
                                End If
                            Next
                            If Not blnSiblingDiffers Then SetTickedValue(ndeParent, eCheckState)
                        End If

                        drwFunction = Nothing
Next_Row:
                    Next

            End Select


        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sets the node's state, then recurses to the root, recomputing each ancestor. Example: in G
    ''' &gt; P &gt; {A, B}, with A Checked and B Unchecked, P becomes Indeterminate and then G
    ''' becomes Indeterminate without G's other children being examined.
    ''' </summary>
    Private Sub SetTickedValue(ByVal ndeNode As LANTAVIA_DX_TreeListNode, ByVal eCheckState As CheckState)
        Try
            ndeNode.CheckState = eCheckState

            If Not ndeNode.ParentNode Is Nothing Then
                Dim ndeParent As LANTAVIA_DX_TreeListNode = ndeNode.ParentNode
                Dim eParentState As CheckState
                Dim blnSiblingDiffers As Boolean

                ' An Indeterminate child forces its parent to Indeterminate, so the siblings need
                ' not be compared.
                If eCheckState = CheckState.Indeterminate Then
                    eParentState = CheckState.Indeterminate
                Else
                    'Has parent got all ticked or 
                    For intCount As Integer = 0 To ndeParent.Nodes.Count - 1
                        If Not ndeParent.Nodes.Item(intCount).CheckState = eCheckState Then
                            eParentState = CheckState.Indeterminate
                            blnSiblingDiffers = True
                            Exit For
                        End If
                    Next

                    If Not blnSiblingDiffers Then eParentState = eCheckState
                End If

                ' Recursion stops at a root, whose ParentNode is Nothing, so there is one call per
                ' level above the node.
                SetTickedValue(ndeNode.ParentNode, eParentState)
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns each function the user reaches through any of their groups. DISTINCT makes a
    ''' function granted by several groups appear once. A constant Checked column of YesNoType.Yes
    ''' is added. The Long user ID is turned into digits, so only a number enters the text.
    ''' </summary>
    Private Shared Function GetSQL_GetUserPermissions(lUserID As Long) As String
        Dim strSQL As String = ""
        Try
            strSQL &= " SELECT "
            strSQL &= "   DISTINCT [Function_FunctionGroup].[FunctionID] "
            strSQL &= ", " & CStr(CInt(YesNoType.Yes)) & " AS [Checked] "
            strSQL &= " FROM "
            strSQL &= "   [User_UserGroup] "
            strSQL &= " INNER JOIN [UserGroup_FunctionGroup] ON [UserGroup_FunctionGroup].UserGroupID = [User_UserGroup].UserGroupID "
            strSQL &= " INNER JOIN [Function_FunctionGroup] ON [Function_FunctionGroup].[FunctionGroupID] = [UserGroup_FunctionGroup].FunctionGroupID "
            strSQL &= " WHERE User_UserGroup.UserID = " & CStr(lUserID)

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

#Region "Button Functions"

    ''' <summary>
    ''' Empties the name box and the label and unticks every node directly. No parent recalculation
    ''' is needed, since all nodes end Unchecked.
    ''' </summary>
    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        Try
            txtUserName.Text = ""
            For Each lngID As Long In _hstNodes.Keys
                Dim ndeNode As LANTAVIA_DX_TreeListNode = _hstNodes.Item(lngID)
                ndeNode.CheckState = CheckState.Unchecked
            Next
            lblNodeInformation.Text = ""

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    Private Sub Functions_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tlFunctions.MouseMove
        Try
            Dim info As DevExpress.XtraTreeList.TreeListHitInfo
            ' Hit-tests the cursor. Only over a cell does the label change, to the node's Name,
            ' which LoadFunctions set to the function code; elsewhere the last text remains.
            info = tlFunctions.CalcHitInfo(New Point(e.X, e.Y))
            If info.HitInfoType = DevExpress.XtraTreeList.HitInfoType.Cell Then
                lblNodeInformation.Text = CType(info.Node, LANTAVIA_DX_TreeListNode).NodeInfo.Name
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region
#Region "Event Functions"

    ''' <summary>
    ''' Each new user ID reapplies that user's ticks to the tree that has already been built.
    ''' </summary>
    Private Sub txtUserName_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUserName.ID_Changed
        Try
            LoadFunctionToTreeList()

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
