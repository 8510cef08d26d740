' Windows form for entering, editing or viewing one user group: its code, description, manager,
' active and touch-screen flags, member users and function groups. The caller sets UserGroup and
' Mode before showing it, because the Load handler reads both. Loading goes through
' LoadDetailToForm. In Edit mode that method takes a record lock, fills the controls, and appends
' members and function groups to the two tree lists. It also records them in _lstMembers and
' _lstFGs as the baseline that the closing check compares against. Saving reads the node Tags back
' into ID arrays, and the lock is released on close, on Clear and after a successful edit save.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Data
Imports CentralHandlerLibrary
Imports System.Reflection
Imports DBStructure
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports System.Drawing
Imports LANTAVIA_DX_Controls
Imports System.ComponentModel
Imports LANTAVIA_DX_TreeList
Public Class frmUserGroup
    Inherits LANTAVIA_DX_Form
    ''' <summary>
    ''' Record being loaded or edited; its ID drives locking, loading and saving. LoadDetailToForm
    ''' receives it ByRef, so assignments there change this field.
    ''' </summary>
    Private _typUserGroup As TB_UserGroup
    ''' <summary>
    ''' Scratch record that ShouldContinueWithoutSave fills from the controls so it can be compared
    ''' field by field with _typUserGroup.
    ''' </summary>
    Private _typNewUserGroup As TB_UserGroup
    Private _eMode As enumFormOpeningMode
    ''' <summary>
    ''' Lock type ID for user-group records, resolved in Load. Every CheckLock, LockRecord and
    ''' UnLockRecord call in this form uses it.
    ''' </summary>
    Private _lLockTypeID As Long
    ''' <summary>
    ''' Shared by every instance of the form and created only in the Resize handler.
    ''' InitialiseTextBoxes reads it during Load, so it must already exist by then.
    ''' </summary>
    Private Shared _typDefaultValueVar As clsDefaultValueVar
    ''' <summary>
    ''' True while Load runs, so that txtGroupName_ID_Changed does not start a second load.
    ''' </summary>
    Private _bIsLoading As Boolean
    ''' <summary>
    ''' Function-group IDs as loaded from the database, stored as strings, e.g. ID 42 becomes "42".
    ''' This is the baseline for detecting unsaved tree changes.
    ''' </summary>
    Private _lstFGs As New List(Of String)
    ''' <summary>
    ''' Members as loaded, with ID and Active only. Used for change detection and for the strikeout
    ''' style on inactive users.
    ''' </summary>
    Private _lstMembers As New List(Of cls_User)
    ''' <summary>
    ''' Set once SaveUserGroupForm gets past its validation, whatever the save result. After that,
    ''' closing skips the unsaved-changes prompt.
    ''' </summary>
    Private _bSavedChanges As Boolean = False
#Region "Form Propeties"

    Public Property UserGroup() As TB_UserGroup
        Get
            UserGroup = _typUserGroup
        End Get
        Set(ByVal Value As TB_UserGroup)
            _typUserGroup = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting the mode also renames the form and sets its caption. Only ViewOnly changes the
    ''' controls; Edit and Entry leave them as they are.
    ''' </summary>
    Public Property Mode() As enumFormOpeningMode
        Get
            Mode = _eMode
        End Get
        Set(ByVal Value As enumFormOpeningMode)
            _eMode = Value

            Select Case _eMode
                Case enumFormOpeningMode.Edit
                    Me.Name = "frmUserGroup_Edit"
                    Me.Text = "User Group - Edit"


                Case enumFormOpeningMode.ViewOnly
                    Me.Name = "frmUserGroup_View"
                    Me.Text = "User Group - View"
                    ChangeReadonlyView(True)

                Case Else
                    Me.Name = "frmUserGroup_Entry"
                    Me.Text = "User Group - Entry"
            End Select

        End Set
    End Property
#End Region
    ''' <summary>
    ''' Reloads the current group into the form by its ID.
    ''' </summary>
    Public Overrides Sub Refresh()
        Try
            LoadDetailToForm(_typUserGroup)
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub frmUserGroup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            ' Reset after the Try block, so the flag is cleared even when a step below fails.
            _bIsLoading = True
            ' Set up record lock type
            _lLockTypeID = CLng(gtypConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.NumField1, eRecordLockType.Security_UserGroup, SearchParam_SortByTypes.ID))


            ' Initialise Textboxes first 
            ' This will disable or visible for browse buttons and revalidate controls
            InitialiseTextBoxes()
            ' Must run before any load, because LoadUserToForm and LoadFunctionGroupToForm append
            ' nodes to the columns created here.
            InitialiseTreeLists()
            ' Load User Group form
            Select Case _eMode
                ' A new group has no existing record to look up, so the browse button stays
                ' hidden.
                Case enumFormOpeningMode.Entry
                    DisableBrowsing()
                Case enumFormOpeningMode.Edit, enumFormOpeningMode.ViewOnly
                    ' Uses the ID the caller supplied through UserGroup. In Edit mode this is also
                    ' where the lock is taken.
                    LoadDetailToForm(_typUserGroup)
            End Select

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        _bIsLoading = False
    End Sub

    ''' <summary>
    ''' Prepares the group and manager lookup boxes, then hides optional controls according to
    ''' installed modules and user defaults.
    ''' </summary>
    Private Sub InitialiseTextBoxes()
        Try
            txtGroupName.CentralHandler = gchlHandler
            txtManager.CentralHandler = gchlHandler
            txtManager.DetailsObject = New clsUser

            ' Default Manager Visibility if installed or not
            If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.Warehouse, gtypConnection, False) = False Then
                ' Manager fields are hidden unless the Warehouse module is installed.
                txtManager.Visible = False
                lblManager.Visible = False
                btnBrowseManager.Visible = False
            End If
            ' Default touchscreen through condifguration
            If Val(_typDefaultValueVar.GetValue("USER_TOUCHSCREEN", EnumReturnValue.Id)) = 1 Then
                ' Val turns the stored value into a number, so a non-numeric or empty value gives
                ' 0 and the checkbox stays visible. It is hidden only when the value is 1.
                chkTouchScreen.Visible = False
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Both tree lists share one image collection, so the ImageSize set for tlMembers below also
    ''' applies to tlFunctionGroup. Icons are 1.5 times the font size, rounded to whole pixels; for
    ''' example an 8.25 pt font gives 12.375, which becomes 12 x 12.
    ''' </summary>
    Private Sub InitialiseTreeLists()
        Try
            Dim imgcol As DevExpress.Utils.ImageCollection

            tlFunctionGroup.FormatAndCreateSingleColumn("Function Groups")
            tlFunctionGroup.UISettings.ShowIcons = True
            imgcol = New frmImageLibrary().imgcol
            imgcol.ImageSize = New Size(1.5 * tlFunctionGroup.Font.Size, 1.5 * tlFunctionGroup.Font.Size)
            tlFunctionGroup.StateImageList = imgcol
            tlFunctionGroup.Nodes.Clear()

            tlMembers.FormatAndCreateSingleColumn("Members")
            tlMembers.UISettings.ShowIcons = True
            imgcol.ImageSize = New Size(1.5 * tlMembers.Font.Size, 1.5 * tlMembers.Font.Size)
            tlMembers.StateImageList = imgcol
            ' Zero indent turns the member tree into a flat list.
            tlMembers.TreeLevelWidth = 0
            tlMembers.Nodes.Clear()
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the shared defaults for the "USER" section the first time any instance resizes.
    ''' Later instances reuse the same object.
    ''' </summary>
    Private Sub frmUserGroup_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Try
            ' Make sure the defaults are set
            If _typDefaultValueVar Is Nothing Then
                _typDefaultValueVar = New clsDefaultValueVar(gtypConnection, "USER")
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Releases the lock taken in LoadDetailToForm. Only Edit mode with a real ID ever holds one.
    ''' </summary>
    Private Sub frmUserGroup_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        Try
            ' unlock the user group before closing
            If _eMode = enumFormOpeningMode.Edit And _typUserGroup.ID > 0 Then
                clsRecordLock.UnLockRecord(_lLockTypeID, _typUserGroup.ID, gtypConnection)
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#Region "Control Events"
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            SaveUserGroupForm()
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The lock must be released first, because ClearUserGroupDetail(True) sets the ID to 0 and the
    ''' lock could no longer be found by ID.
    ''' </summary>
    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        Try
            ' unlock the user group before clearing
            If _eMode = enumFormOpeningMode.Edit And _typUserGroup.ID > 0 Then
                clsRecordLock.UnLockRecord(_lLockTypeID, _typUserGroup.ID, gtypConnection)
            End If
            ClearUserGroupDetail(True)

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick a function group from a dialog and appends it unless its ID is already in
    ''' the tree. An ERROR_ result from the duplicate check also skips the add.
    ''' </summary>
    Private Sub btnAddFunctGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddFunctGroup.Click
        Try
            Dim frmListbox As frmFunctionGroup_ListBox, dlgResult As DialogResult
            frmListbox = gchlHandler.ApplicationObject.GetForm("mnuFunctionGroup_Listbox")
            dlgResult = frmListbox.ShowDialog(Me)
            If dlgResult <> Windows.Forms.DialogResult.OK Then Exit Sub

            If Me.IsFunctionBelongToGroup(frmListbox.ID) <> TrueFalseErrorType.FALSE Then Exit Sub
            ' Append in the treelist
            Dim aryData As Object, Node As LANTAVIA_DX_TreeListNode
            aryData = New Object() {frmListbox.Code}
            Node = New LANTAVIA_DX_TreeListNode
            Node = tlFunctionGroup.AppendNode(aryData, -1)
            Node.StateImageIndex = LANTAVIA_DX_Menu.IconIndex.FunctionGroup
            ' The Tag holds the function-group ID. The duplicate check, the save arrays and the
            ' closing comparison all read it.
            Node.Tag = frmListbox.ID
            ' New nodes are Unchecked, while nodes loaded from the database are Indeterminate.
            Node.CheckState = CheckState.Unchecked

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the node from the tree only. _lstFGs keeps the loaded ID, so the closing check sees
    ''' the removal as a change.
    ''' </summary>
    Private Sub btnRemoveFunctGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveFunctGroup.Click
        Try
            With tlFunctionGroup
                If .FocusedNode Is Nothing Then Exit Sub
                .Nodes.RemoveAt(.GetNodeIndex(.FocusedNode))
            End With
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as adding a function group, but for users. New members are not added to
    ''' _lstMembers, so they never get the inactive strikeout.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Try
            Dim frmListbox As frmUserListBox, dlgResult As DialogResult
            frmListbox = gchlHandler.ApplicationObject.GetForm("mnuuserlistbox")
            dlgResult = frmListbox.ShowDialog(Me)
            If dlgResult <> Windows.Forms.DialogResult.OK Then Exit Sub

            If Me.IsUserBelongToGroup(frmListbox.ID) <> TrueFalseErrorType.FALSE Then Exit Sub
            ' Append in the treelist
            Dim aryData As Object, Node As LANTAVIA_DX_TreeListNode
            aryData = New Object() {frmListbox.Code}
            Node = New LANTAVIA_DX_TreeListNode
            Node = tlMembers.AppendNode(aryData, -1)
            Node.StateImageIndex = LANTAVIA_DX_Menu.IconIndex.Member
            ' The user ID stored here is what SaveUserGroupForm writes into UserID and what
            ' IsUserBelongToGroup compares.
            Node.Tag = frmListbox.ID
            Node.CheckState = CheckState.Indeterminate

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the focused member from the tree only; the loaded baseline list is unchanged.
    ''' </summary>
    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        Try
            With tlMembers
                If .FocusedNode Is Nothing Then Exit Sub
                .Nodes.RemoveAt(.GetNodeIndex(.FocusedNode))
            End With
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnBrowseUserGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseUserGroup.Click
        Try
            ' A group picked here changes txtGroupName.ID, which raises ID_Changed and loads that
            ' group.
            txtGroupName.LookupCode(True)
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Looks for another active touch-screen group. Returns True and passes its code back through
    ''' sGroupCode, or False when there is none. A database error or an exception is reported and
    ''' also ends with the default False.
    ''' </summary>
    Private Function FindGroupsWithTouchScreen(ByVal lExceptThisID As Long, ByRef sGroupCode As String) As Boolean

        Try

            Dim sCriteria As String
            Dim sSQL As String
            Dim datRes As DataSet

            ' The current group is excluded by ID. In Entry mode the ID is 0, so every active
            ' touch-screen group counts.
            sCriteria = " WHERE ([IsTouchScreenGroup] = 1) AND ([Active] = 1) AND ID <> " & lExceptThisID

            sSQL = GetSQL_Search_UserGroup(sCriteria, 0)
            datRes = gdbcConnector.GetDataSet(sSQL)
            Select Case gdbcConnector.DatasetIsEmpty(datRes)
                Case TrueFalseErrorType.TRUE
                    Return False
                Case TrueFalseErrorType.ERROR_
                    gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, gdbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.FALSE
                    ' Only the first matching row is reported, even if several groups match.
                    sGroupCode = datRes.Tables(0).Rows(0).Item("Code")
                    Return True
            End Select
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs when the group lookup box gets a new ID and loads that group. It is ignored during
    ''' Load.
    ''' </summary>
    Private Sub txtGroupName_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtGroupName.ID_Changed
        Try
            If _bIsLoading Then Exit Sub
            ' ID 0 means the box was cleared, for example by ClearUserGroupDetail or after a
            ' failed lock. Without this guard those cases would trigger a reload.
            If txtGroupName.ID = 0 Then Exit Sub
            _typUserGroup.ID = txtGroupName.ID
            LoadDetailToForm(_typUserGroup)

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub txtDescription_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtDescription.KeyDown

        Try

            ' Hands the key event to the shared helper to move focus on from the description
            ' field.
            gcmlCommonFunction.GotoNextField(e, sender, Me)

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region
#Region "Form Functions"

    ''' <summary>
    ''' Called with _typUserGroup, so ByRef changes here land on the form's record. Only a TRUE
    ''' result from LoadUserGroupDetail fills the controls. The browse state and both tree lists are
    ''' then loaded for whatever ID remains, even when the detail load found nothing.
    ''' </summary>
    Private Sub LoadDetailToForm(ByRef typUserGroup As TB_UserGroup)
        Try
            Dim sLockedBySessionID As String, sSearchAdtCriteria As String
            sLockedBySessionID = ""
            Dim typSearchOption As SearchUserGroup_OptionTypes
            typSearchOption.SearchKey = typUserGroup.ID
            typSearchOption.SearchType = SearchUserGroup_Types.ID
            ' Enabled before loading; ChangeReadonly disables it again if another session holds
            ' the lock.
            btnClear.Enabled = True
            Select Case Mod_UserGroup.LoadUserGroupDetail(typUserGroup, typSearchOption)
                Case TrueFalseErrorType.TRUE
                    Dim sLockedByUserWinName As String
                    If _eMode = enumFormOpeningMode.Edit And _typUserGroup.ID > 0 Then
                        sLockedByUserWinName = ""
                        ' FALSE means no one holds the record, so this session tries to lock it.
                        ' TRUE means it is locked elsewhere: the form shows the locking session
                        ' and becomes read-only. ERROR_ attempts the lock, drops the record and
                        ' stops.
                        Select Case clsRecordLock.CheckLock(_lLockTypeID, typUserGroup.ID, False, gtypConnection, sLockedBySessionID, sLockedByUserWinName, 0)
                            Case TrueFalseErrorType.FALSE
                                If Not clsRecordLock.LockRecord(_lLockTypeID, typUserGroup.ID, gtypConnection, typUserGroup.Description) Then
                                    ' Losing the race for the lock drops the record and zeroes the
                                    ' lookup ID. The event handler ignores ID 0, and the early
                                    ' exit leaves both trees empty.
                                    typUserGroup = Nothing
                                    txtGroupName.ID = 0
                                    Exit Sub
                                End If
                            Case TrueFalseErrorType.TRUE
                                gchlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, sLockedBySessionID)
                                ChangeReadonly(True)
                            Case TrueFalseErrorType.ERROR_
                                clsRecordLock.LockRecord(_lLockTypeID, typUserGroup.ID, gtypConnection, typUserGroup.Description)
                                typUserGroup = Nothing
                                Exit Sub
                            Case Else
                        End Select
                    End If


                    txtDescription.Text = typUserGroup.Description
                    If typUserGroup.Active = YesNoType.Yes Then
                        chkActive.Checked = True
                    Else
                        chkActive.Checked = False
                    End If
                    txtManager.PopulateDetails(typUserGroup.ManagerID)
                    If typUserGroup.IsTouchScreenGroup = 1 Then
                        chkTouchScreen.Checked = True
                    Else
                        chkTouchScreen.Checked = False
                    End If
                    With txtGroupName
                        .ID = typUserGroup.ID
                        .Code = typUserGroup.Code
                        ' Caret goes to the end of the code.
                        If (.Enabled And .Visible) Then .Focus()
                        .SelectionStart = .Text.Length
                        .SelectionLength = .Text.Length
                    End With


            End Select
            ' A loaded group cannot be swapped through the browse button. Without an ID, browsing
            ' is offered, except in Entry mode, where EnableBrowsing returns early.
            If typUserGroup.ID > 0 Then
                DisableBrowsing()
            Else
                EnableBrowsing()
            End If
            ' Both loaders append to the current tree contents and baseline lists rather than
            ' replacing them.
            LoadUserToForm()
            LoadFunctionGroupToForm()

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the member tree for the current group ID. Each row becomes a node with the username as
    ''' text and the user ID as Tag, plus a baseline entry holding ID and Active. An empty result
    ''' adds nothing.
    ''' </summary>
    Private Sub LoadUserToForm()
        Try
            Dim typSearchOption As SearchUser_UserGroup_OptionTypes
            typSearchOption.SearchKey = _typUserGroup.ID
            typSearchOption.SearchType = SearchUser_UserGroup_Types.UserGroup
            Dim Node As LANTAVIA_DX_TreeListNode
            Dim datUser As DataSet
            datUser = GetUser_UserGroupDetail(typSearchOption)
            Select Case gdbcConnector.DatasetIsEmpty(datUser)
                Case TrueFalseErrorType.TRUE
                    Exit Select
                Case TrueFalseErrorType.ERROR_
                    gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, gdbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.FALSE
                    With datUser.Tables(0)
                        Dim lExCounter As Long
                        For lExCounter = 0 To .Rows.Count - 1
                            Dim aryData As Object
                            aryData = New Object() {.Rows(lExCounter)("Username")}
                            Node = tlMembers.AppendNode(aryData, -1)
                            Node.StateImageIndex = LANTAVIA_DX_Menu.IconIndex.Member
                            Node.Tag = .Rows(lExCounter)("ID")
                            Node.CheckState = CheckState.Indeterminate
                            Dim typUser As New cls_User()
                            typUser.ID = CLng(.Rows(lExCounter)("ID"))
                            ' Active is kept so tlMembers_NodeCellStyle can strike out inactive
                            ' users.
                            typUser.Active = CType(.Rows(lExCounter)("Active"), YesNoType)

                            _lstMembers.Add(typUser)
                        Next
                    End With
            End Select
            Node = Nothing
            datUser = Nothing
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the function-group tree the same way, showing the Code column and keeping each ID as
    ''' the node Tag and as a string in _lstFGs.
    ''' </summary>
    Private Sub LoadFunctionGroupToForm()
        Try
            Dim typSearchOption As SearchUserGroup_FunctionGroup_OptionTypes
            typSearchOption.SearchKey = _typUserGroup.ID
            typSearchOption.SearchType = SearchUserGroup_FunctionGroup_Types.SearchfromUserGroup
            Dim Node As LANTAVIA_DX_TreeListNode
            Dim datFunct As DataSet
            datFunct = GetUserGroup_FunctionGroupDetail(typSearchOption)
            Select Case gdbcConnector.DatasetIsEmpty(datFunct)
                Case TrueFalseErrorType.TRUE
                    Exit Select
                Case TrueFalseErrorType.ERROR_
                    gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, gdbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.FALSE
                    With datFunct.Tables(0)
                        Dim lExCounter As Long
                        For lExCounter = 0 To .Rows.Count - 1
                            Dim aryData As Object
                            aryData = New Object() {.Rows(lExCounter)("Code")}
                            Node = tlFunctionGroup.AppendNode(aryData, -1)
                            Node.StateImageIndex = LANTAVIA_DX_Menu.IconIndex.FunctionGroup
                            Node.Tag = .Rows(lExCounter)("ID")
                            Node.CheckState = CheckState.Indeterminate
                            ' The row ID is stored as a string so it can be compared with the
                            ' CStr(Tag) values built in ShouldContinueWithoutSave.
                            _lstFGs.Add(.Rows(lExCounter)("ID"))
                        Next
                    End With
            End Select
            Node = Nothing
            datFunct = Nothing
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the form, copies the controls into _typUserGroup, and inserts or updates depending
    ''' on Mode. After a successful save it clears the form for the next record. Each failed check
    ''' shows a message and exits before anything is written.
    ''' </summary>
    Private Sub SaveUserGroupForm()
        Try
            Dim sLockedBySessionID As String, sLockedByUserWinName As String, sCode As String
            If _eMode = enumFormOpeningMode.Edit Then
                sLockedBySessionID = ""
                sLockedByUserWinName = ""
                ' In Edit mode the save goes ahead only if CheckLock confirms this session still
                ' holds the lock. Any other result stops it.
                If clsRecordLock.CheckLock(_lLockTypeID, _typUserGroup.ID, True, gtypConnection, sLockedBySessionID, sLockedByUserWinName, 0) <> TrueFalseErrorType.TRUE Then
                    gchlHandler.MLMsg_Handler("stdNotLockedError", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
            End If
            If txtGroupName.Text.Trim = "" Then
                gchlHandler.MLMsg_Handler("frmUserGroup_1", MsgBoxStyle.Exclamation)
                txtGroupName.Focus()
                Exit Sub
            End If

            If _eMode = enumFormOpeningMode.Edit Then
                If _typUserGroup.ID < 1 Then
                    gchlHandler.MLMsg_Handler("frmUserGroup_2", MsgBoxStyle.Exclamation)
                    txtGroupName.Focus()
                    Exit Sub
                End If
            End If

            If clsCommonFunctions.ValidateAdvText(txtManager, lblManager.Text, EValAdvText.CheckForValidID, gtypConnection, False) = False Then Exit Sub
            ' Only one active touch-screen group may exist. For example, editing group 5 while
            ' group "TS1" is already an active touch-screen group shows a message naming "TS1" and
            ' saves nothing.
            If chkTouchScreen.Checked = True Then
                sCode = ""
                If FindGroupsWithTouchScreen(_typUserGroup.ID, sCode) Then
                    gchlHandler.MLMsg_Handler("frmUserGroup_3", MsgBoxStyle.Exclamation, sCode)
                    Exit Sub
                End If
            End If
            Dim sNotes As String
            sNotes = ""
            With _typUserGroup
                .Code = txtGroupName.Text.Trim
                .Description = txtDescription.Text.Trim
                If _eMode = enumFormOpeningMode.Entry Then
                    ' Entry always inserts a new row, even if a group was browsed earlier.
                    .ID = 0
                End If
                .Notes = ""
                .ManagerID = txtManager.ID
                If chkActive.Checked Then
                    .Active = YesNoType.Yes
                Else
                    .Active = YesNoType.No
                End If
                If chkTouchScreen.Checked Then
                    .IsTouchScreenGroup = 1
                Else
                    .IsTouchScreenGroup = 0
                End If

                ' The arrays start with one element and grow by one per node, so element 0 keeps
                ' its default value and the IDs sit at 1 to n. For example, 3 members give an
                ' array of length 4 with Tags at indexes 1 to 3.
                ReDim .UserID(0)
                Dim lCnt As Integer
                For lCnt = 0 To tlMembers.Nodes.Count - 1
                    ReDim Preserve .UserID(UBound(.UserID) + 1)
                    .UserID(UBound(.UserID)) = tlMembers.Nodes(lCnt).Tag
                Next
                ReDim .FunctionGroupID(0)
                For lCnt = 0 To tlFunctionGroup.Nodes.Count - 1
                    ReDim Preserve .FunctionGroupID(UBound(.FunctionGroupID) + 1)
                    .FunctionGroupID(UBound(.FunctionGroupID)) = tlFunctionGroup.Nodes(lCnt).Tag
                Next
            End With
            Select Case _eMode
                Case enumFormOpeningMode.Edit
                    ' The lock is released only after a successful update; if the update fails the
                    ' record stays locked and filled in.
                    If UpdateUserGroup(_typUserGroup) Then
                        clsRecordLock.UnLockRecord(_lLockTypeID, _typUserGroup.ID, gtypConnection)
                        ClearUserGroupDetail(True)
                    End If


                Case enumFormOpeningMode.Entry
                    If SaveUserGroup(_typUserGroup) Then
                        ClearUserGroupDetail(True)
                    End If


                ' View mode never writes. Focus still returns to the name box and the saved flag
                ' is still set.
                Case enumFormOpeningMode.ViewOnly
                    ' do nothing
            End Select


            txtGroupName.Focus()
            _bSavedChanges = True
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the member nodes for a matching Tag. Returns TRUE for a duplicate, FALSE if not found
    ''' and ERROR_ after an exception. Callers add a member only on FALSE.
    ''' </summary>
    Private Function IsUserBelongToGroup(ByVal _UserID As Long) As TrueFalseErrorType
        Try
            Dim X As Integer
            With tlMembers
                For X = 0 To .Nodes.Count - 1
                    If .Nodes(X).Tag = _UserID Then
                        Return TrueFalseErrorType.TRUE
                    End If
                Next X

            End With
            Return TrueFalseErrorType.FALSE
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return TrueFalseErrorType.ERROR_
        End Try
    End Function
    ''' <summary>
    ''' Same linear Tag scan as IsUserBelongToGroup, over the function-group tree.
    ''' </summary>
    Private Function IsFunctionBelongToGroup(ByVal _FunctionGroupID As Long) As TrueFalseErrorType
        Try
            Dim X As Integer
            With tlFunctionGroup
                For X = 0 To .Nodes.Count - 1
                    If .Nodes(X).Tag = _FunctionGroupID Then
                        Return TrueFalseErrorType.TRUE
                    End If
                Next X

            End With
            Return TrueFalseErrorType.FALSE
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return TrueFalseErrorType.ERROR_
        End Try
    End Function

    ''' <summary>
    ''' Resets the inputs to entry defaults (active checked, touch-screen unchecked, both trees
    ''' empty). The baseline lists are emptied too, so a later closing check compares against an
    ''' empty group.
    ''' </summary>
    Private Sub ClearUserGroupDetail(ByVal bClearUserGroupName As Boolean)
        Try
            If bClearUserGroupName Then
                txtGroupName.Text = ""
                ' Zeroing the ID here is what lets the check below turn browsing back on.
                _typUserGroup.ID = 0
            End If
            txtDescription.Text = ""
            txtManager.Text = ""
            chkActive.Checked = True
            chkTouchScreen.Checked = False
            With tlMembers
                .Nodes.Clear()
            End With
            _lstMembers.Clear()
            With tlFunctionGroup
                .Nodes.Clear()
            End With
            _lstFGs.Clear()
            If _typUserGroup.ID > 0 Then
                DisableBrowsing()
            Else
                EnableBrowsing()
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the group browse button in Edit and ViewOnly modes only; Entry mode returns before
    ''' changing anything.
    ''' </summary>
    Private Sub EnableBrowsing()
        Try
            If _eMode = enumFormOpeningMode.Entry Then Exit Sub
            With txtGroupName
                ' At 200 pixels the name box leaves room for the browse button. DisableBrowsing
                ' widens it to 232, so the box fills the 32 pixels the hidden button frees.
                .Width = 200
            End With
            txtGroupName.SuppressLookup = False
            btnBrowseUserGroup.Visible = True
            btnBrowseUserGroup.Enabled = True

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the browse button and stops lookups from the name box, for example while a loaded
    ''' group is being edited.
    ''' </summary>
    Private Sub DisableBrowsing()
        Try
            With txtGroupName
                .Width = 232
            End With
            txtGroupName.SuppressLookup = True
            btnBrowseUserGroup.Visible = False
            btnBrowseUserGroup.Enabled = False
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Once a save has run, closing goes ahead without asking. Otherwise the close is cancelled
    ''' unless ShouldContinueWithoutSave returns True. The Closed handler, which releases the lock,
    ''' runs only if closing is not cancelled.
    ''' </summary>
    Private Sub frmUserGroup_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            If _bSavedChanges Then Exit Sub

            If Not ShouldContinueWithoutSave() Then
                e.Cancel = True
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether closing may discard unsaved input. The user is asked only when something
    ''' changed, and a No answer returns False. An exception also returns False, which keeps the
    ''' form open.
    ''' </summary>
    Private Function ShouldContinueWithoutSave() As Boolean
        Try
            Dim bMessageIsShown As Boolean = False
            Dim eResult As MsgBoxResult
            Dim lstMembers As New List(Of String)
            Dim lstFGs As New List(Of String)
            Dim blnFGsChanged As Boolean = False
            Dim blnManagerChanged As Boolean = False

            If _eMode = enumFormOpeningMode.ViewOnly Then Return True

            If _eMode = enumFormOpeningMode.Entry Then
                ' In Entry mode, any non-blank name or description or any node in either tree
                ' counts as unsaved input.
                If (txtGroupName.Text.Trim <> "") Or (txtDescription.Text.Trim <> "") Or (tlMembers.Nodes.Count <> 0) Or (tlFunctionGroup.Nodes.Count <> 0) Then
                    bMessageIsShown = True
                Else
                    bMessageIsShown = False
                End If
            ElseIf _eMode = enumFormOpeningMode.Edit Then
                With _typNewUserGroup
                    .Code = txtGroupName.Text.Trim
                    .Description = txtDescription.Text.Trim
                    .ManagerID = txtManager.ID
                    If chkActive.Checked Then
                        .Active = YesNoType.Yes
                    Else
                        .Active = YesNoType.No
                    End If
                    If chkTouchScreen.Checked Then
                        .IsTouchScreenGroup = 1
                    Else
                        .IsTouchScreenGroup = 0
                    End If
                    Dim i As Integer
                    For i = 0 To tlMembers.Nodes.Count - 1
                        ' Tags of 0 are skipped, so only real IDs take part in the comparison.
                        If tlMembers.Nodes(i).Tag <> 0 Then
                            lstMembers.Add(CStr(tlMembers.Nodes(i).Tag))
                        End If
                    Next
                    For i = 0 To tlFunctionGroup.Nodes.Count - 1
                        If tlFunctionGroup.Nodes(i).Tag <> 0 Then
                            lstFGs.Add(CStr(tlFunctionGroup.Nodes(i).Tag))
                        End If
                    Next
                    ' A different count means a change. With equal counts, Except finds any
                    ' current ID missing from the baseline: baseline {"3","7"} and current
                    ' {"3","9"} yield "9", so blnManagerChanged is set. Here that flag tracks
                    ' member changes.
                    If lstMembers.Count <> _lstMembers.Count Then
                        blnManagerChanged = True
                    Else
                        For Each _AddedGroups As String In lstMembers.Except(_lstMembers.Select(Function(t) t.ID.ToString())).ToArray()
                            blnManagerChanged = True
                        Next
                    End If
                    ' The function groups use the same count-then-Except test against _lstFGs.
                    If lstFGs.Count <> _lstFGs.Count Then
                        blnFGsChanged = True
                    Else
                        For Each _AddedGroups As String In lstFGs.Except(_lstFGs).ToArray()
                            blnFGsChanged = True
                        Next
                    End If

                    ' The scalar fields are compared against the record as last loaded. A change
                    ' to any of them, or to either tree, triggers the prompt.
                    If _typNewUserGroup.Code <> _typUserGroup.Code Or
                        _typNewUserGroup.Description <> _typUserGroup.Description Or
                        _typNewUserGroup.ManagerID <> _typUserGroup.ManagerID Or
                        _typNewUserGroup.Active <> _typUserGroup.Active Or
                        _typNewUserGroup.IsTouchScreenGroup <> _typUserGroup.IsTouchScreenGroup Or
                        blnManagerChanged = True Or
                        blnFGsChanged = True Then
                        bMessageIsShown = True
                    Else
                        bMessageIsShown = False
                    End If
                End With


            End If
            If bMessageIsShown Then
                ' Returns False only on No, so any other answer lets the form close.
                eResult = gchlHandler.MLMsg_Handler("frmUerGroup_01", MsgBoxStyle.YesNo + MsgBoxStyle.Question)
                If eResult = MsgBoxResult.No Then
                    Return False
                End If
            End If

            Return True

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Locks every editable control and the action buttons through the shared helpers. Used when
    ''' another session holds the lock on the record.
    ''' </summary>
    Private Sub ChangeReadonly(ByVal bMakeReadonly As Boolean)

        Try
            clsCommonFunctions.ChangeReadonlyForm(Me, bMakeReadonly, gtypConnection)
            clsCommonFunctions.ChangeReadonlyTextbox(txtGroupName, bMakeReadonly, gtypConnection)
            clsCommonFunctions.ChangeReadonlyTextbox(txtDescription, bMakeReadonly, gtypConnection)
            clsCommonFunctions.ChangeReadonlyTextbox(txtManager, bMakeReadonly, gtypConnection)
            clsCommonFunctions.ChangeReadOnlyObject(chkActive, bMakeReadonly, gtypConnection)
            clsCommonFunctions.ChangeReadOnlyObject(chkTouchScreen, bMakeReadonly, gtypConnection)

            clsCommonFunctions.ChangeReadOnlyObject(btnAddFunctGroup, bMakeReadonly, gtypConnection)
            clsCommonFunctions.ChangeReadOnlyObject(btnRemoveFunctGroup, bMakeReadonly, gtypConnection)
            clsCommonFunctions.ChangeReadOnlyObject(btnBrowseUserGroup, bMakeReadonly, gtypConnection)
            clsCommonFunctions.ChangeReadOnlyObject(btnBrowseManager, bMakeReadonly, gtypConnection)

            clsCommonFunctions.ChangeReadOnlyObject(btnSave, bMakeReadonly, gtypConnection)
            clsCommonFunctions.ChangeReadOnlyObject(btnAdd, bMakeReadonly, gtypConnection)
            clsCommonFunctions.ChangeReadOnlyObject(btnClear, bMakeReadonly, gtypConnection)
            clsCommonFunctions.ChangeReadOnlyObject(tlFunctionGroup, bMakeReadonly, gtypConnection)
            clsCommonFunctions.ChangeReadOnlyObject(tlMembers, bMakeReadonly, gtypConnection)


            ' Set after the helpers, so Clear ends up disabled whichever way they treated it.
            btnClear.Enabled = False
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ' Based on user selection, make the form readonly
    Private Sub ChangeReadonlyView(ByVal bMakeReadonly As Boolean)

        Try

            ' The whole form is made read-only first; the lines below then reopen only the group
            ' lookup.
            clsCommonFunctions.ChangeReadonlyForm(Me, bMakeReadonly, gtypConnection)
            ' Enable the following again for view mode
            If bMakeReadonly = True Then
                ' In view mode the group name and browse button stay usable, so the user can pick
                ' another group to view; ID_Changed then loads it.
                clsCommonFunctions.ChangeReadonlyTextbox(txtGroupName, False, gtypConnection)
                btnBrowseUserGroup.Enabled = True
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Strikes out members that were loaded as inactive. A node without a Tag is treated as ID 0.
    ''' Members added in this session are not in _lstMembers, so FirstOrDefault returns Nothing and
    ''' they keep the normal font.
    ''' </summary>
    Public Sub tlMembers_NodeCellStyle(sender As Object, e As GetCustomNodeCellStyleEventArgs) Handles tlMembers.NodeCellStyle
        Try
            Dim _lUserID = CLng(If(e.Node.Tag, 0)), _user = _lstMembers.Where(Function(x) x.ID = _lUserID).FirstOrDefault

            If _user IsNot Nothing Then
                If _user.Active = YesNoType.No Then
                    e.Appearance.FontStyleDelta = FontStyle.Strikeout
                End If
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
