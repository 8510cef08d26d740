Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports Enums
Imports DBStructure
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA_DX_Controls
Imports LANTAVIA_DX_TreeList
Imports Interfaces
Imports BrataTec.Mod_Security
Imports Mod_SecurityControl


Partial Public Class frmUser
    Inherits LANTAVIA_DX_Form

#Region "Properties"

    Public Property User As cls_User
        Get
            Return _typUser
        End Get
        Set
            _typUser = Value
        End Set
    End Property

    Public Property Mode As enumFormOpeningMode
        Get
            Return _eMode
        End Get
        Set
            _eMode = Value
            Select Case _eMode
                Case enumFormOpeningMode.modEdit
                    Name = "frmUser_Edit"
                    Text = "User - Edit"
                    btnBrowseCode.Visible = True
                    ' User must be assigned before Mode is set to modEdit, because this reads
                    ' _typUser.Username.
                    txtUsername.Text = _typUser.Username
                Case enumFormOpeningMode.modView
                    Name = "frmUser_View"
                    Text = "User - View"
                    ' View mode makes every field read-only once, when Mode is set.
                    ChangeReadonly(True)
                Case Else
                    Name = "frmUser_Entry"
                    Text = "User - Entry"
                    ' Entry mode has no existing record, so browse and last-updated are hidden and
                    ' lookup is suppressed.
                    btnBrowseCode.Visible = False
                    txtUsername.SuppressLookup = True
                    lblLastUpdated.Visible = False
                    lblLastUpdatedDate.Visible = False
            End Select
        End Set
    End Property

#End Region

#Region "Form Control Procedures"

    Private Sub frmUser_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try

            'Instantiate Lock Type
            _lLockTypeID = gtypConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.enumParamId, 228, SearchParam_SortByTypes.enumNone)


            'Initialise Textboxes
            InitialiseTextBoxes()

            'Initialise TreeLists
            InitialiseTreeLists()

            'Load in the languages
            LoadLanguages()

            'Give the username textbox the focus
            txtUsername.Focus()

            'If a user ID has been passed in, load details for the user with that ID
            If _typUser.ID > 0 Then
                ' txtUsername_ID_Changed does the actual load and, in edit mode, takes the record
                ' lock. This relies on assigning the ID raising that event, so _lLockTypeID must
                ' already be fetched above.
                txtUsername.ID = _typUser.ID

            End If

            'If user is superuser, show superuser checkbox
            If gchlHandler.SecurityObject.IsSuperUser Then
                ' The Super User checkbox is only shown to a logged-in super user.
                chkSuperUser.Visible = True
            End If


        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub InitialiseTextBoxes()
        'this procedure will be used to initialise any textboxes that have popup forms.

        Try
            'Configure Username textbox
            txtUsername.CentralHandler = gchlHandler

            'Configure Country textbox
            txtCountry.CentralHandler = gchlHandler

            'Configure the Browse textbox
            _txtBrowseBox.CentralHandler = gchlHandler

            'Configure Branch textbox
            txtDefaultBranch.CentralHandler = gchlHandler
            txtDefaultBranch.DetailsObject = New clsBranch

            'Configure Depot textbox
            txtDefaultDepot.CentralHandler = gchlHandler
            txtDefaultDepot.DetailsObject = New clsTMS_Depot

            'Configure Warehouse textbox
            txtDefaultWarehouse.CentralHandler = gchlHandler
            txtDefaultWarehouse.DetailsObject = New clsWarehouse

            'Configure Driver textbox
            txtDriver.CentralHandler = gchlHandler
            txtDriver.DetailsObject = New clsDriver
            ' The driver textbox stays read-only until chkDriver is ticked.
            clsCommonFunctions.ChangeReadonlyAdvTextbox(txtDriver, True, gtypConnection)

            'Configure WorkCentre textbox
            txtDefaultWorkCentre.CentralHandler = gchlHandler
            txtDefaultWorkCentre.DetailsObject = New clsWorkCentre

            'Configure Authorisation Level textbox
            txtAuthorisationLevel.CentralHandler = gchlHandler

            'Configure Security Level textbox
            txtSecurityLevel.CentralHandler = gchlHandler

            'Set the top position for next field to be shown. 
            _iTopHiddenFields = lblAuthorisationLevel.Top

            'Show Authorisation level if required
            If Val(_typDefaultValueVar.GetValue("SHOW_AUTHORISATION_LEVELS", EnumReturnValue.modTable)) = Val(clsYesNoVar.GetValue(gtypConnection, YesNoType.enumYes, ReturnTypes.ID)) Then
                lblAuthorisationLevel.Visible = True
                txtAuthorisationLevel.Visible = True
                btnBrowseAuthorisationLevel.Visible = True
                _iTopHiddenFields += 24
            End If

            'Show pda user flag if screen mobile is installed
            If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.ScreenMobile, gtypConnection, False) Then
                chkPDAUser.Visible = True
                chkPDAUser.Top = _iTopHiddenFields
                _iTopHiddenFields += 24
            End If

            'Show Security Level if required
            If Val(_typDefaultValueVar.GetValue("SHOW_SECURITY_LEVEL", EnumReturnValue.modTable)) = Val(clsYesNoVar.GetValue(gtypConnection, YesNoType.enumYes, ReturnTypes.ID)) Then
                lblSecurityLevel.Visible = True
                txtSecurityLevel.Visible = True
                btnBrowseSecurityLevel.Visible = True

                lblSecurityLevel.Top = _iTopHiddenFields
                txtSecurityLevel.Top = _iTopHiddenFields
                btnBrowseSecurityLevel.Top = _iTopHiddenFields

                _iTopHiddenFields += 24
            End If

            ' When PDA User is visible, Super User shares its row, so the running top is not
            ' advanced for it.
            If gchlHandler.SecurityObject.IsSuperUser Then
                If chkPDAUser.Visible = True Then
                    chkSuperUser.Top = chkPDAUser.Top
                Else
                    'Position the 'Super User' checkbox next line down
                    chkSuperUser.Top = _iTopHiddenFields
                    _iTopHiddenFields += 24
                End If
            End If

            'Hide the Driver fields if the USER_LINKEDTODRIVER setting is 1
            If Val(_typDefaultValueVar.GetValue("USER_LINKEDTODRIVER", EnumReturnValue.modTableRecord)) = 1 Then
                chkDriver.Visible = False
                txtDriver.Visible = False
                btnBrowseDriver.Visible = False
            End If

            'Show Warehouses if required
            If _typDefaultValueVar.GetValue_DefaultValue("SHOW_WAREHOUSE_RESTRICTION") = clsYesNoVar.Yes(gtypConnection) Then
                chkRestrictWarehouses.Visible = True
                grdWarehouses.Visible = True
            End If

            'Configure Grid Warehouses
            grdWarehouses.InitialiseGrid("grdUserWarehouse", gdbcConnector, gchlHandler)
            ' The grid starts read-only. chkRestrictWarehouses_CheckedChanged makes it editable
            ' when the box is ticked.
            clsCommonFunctions.ChangeReadonlyGrid(grdWarehouses, True, gtypConnection)

            'Add new warehouses if in entry mode
            If _eMode = enumFormOpeningMode.modEntry Then
                ' No user exists yet in entry mode, so the grid is queried with UserID -1. The
                ' default values are then set before the blank warehouse line is added.
                grdWarehouses.SQLVariables("%UserID%") = -1
                grdWarehouses.RefreshData(False)
                gcmlCommonFunction.SetDefault(CType(grdWarehouses.DataSource, DataView).Table.DataSet, "")
                AddNewWarehouseLine()
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub InitialiseTreeLists()
        Try

            'Format & Create TreeList
            tlMemberOf.FormatAndCreateSingleColumn("Member Of")
            tlMemberOf.UISettings.ShowIcons = True

            Dim frmimglist As New frmImageLibrary

            Dim imagelist As DevExpress.Utils.ImageCollection = frmimglist.imgcol


            ' Icons are sized from the tree's font. For example, a font size of 10 gives 15 x 15.
            ' Fractional results such as 8.25 x 1.5 = 12.375 are converted to whole pixels (12).
            imagelist.ImageSize = New Size(1.5 * tlMemberOf.Font.Size, 1.5 * tlMemberOf.Font.Size)

            tlMemberOf.StateImageList = imagelist

            ' A level width of 0 keeps the single-level group list flush left.
            tlMemberOf.TreeLevelWidth = 0
            tlMemberOf.Nodes.Clear()

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub LoadLanguages()
        Try

            Dim i As Integer

            'Load in the languages form libraries into the Language combo
            cmbLanguage.Items.Clear()
            ' sysInfo.Languages is read from index 1, so combo position is i - 1. The current
            ' language becomes the selection, and if none matches nothing is selected.
            For i = 1 To UBound(sysInfo.Languages)
                'Show each language in the combo
                With cmbLanguage
                    .Items.Add(sysInfo.Languages(i).Description)
                    If sysInfo.Languages(i).ID = sysInfo.CurrentLanguageID Then
                        .SelectedIndex = i - 1
                    End If
                End With
            Next

            'Show Language field if required
            If Val(_typDefaultValueVar.GetValue("SHOW_DEFAULT_LANGUAGE", EnumReturnValue.modTable)) = Val(clsYesNoVar.GetValue(gtypConnection, YesNoType.enumYes, ReturnTypes.ID)) Then
                lblDefaultLanguage.Visible = True
                cmbLanguage.Visible = True
                ' Language takes the next free row and does not advance _iTopHiddenFields, so it
                ' must stay the last optional row. It also needs InitialiseTextBoxes to have run
                ' first.
                lblDefaultLanguage.Top = _iTopHiddenFields
                cmbLanguage.Top = _iTopHiddenFields
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' InitialiseTextBoxes and LoadLanguages read _typDefaultValueVar during Load. It is only ever
    ''' created here, when still Nothing, so it must exist before Load runs.
    ''' </summary>
    Private Sub frmUser_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Try


            If _typDefaultValueVar Is Nothing Then
                _typDefaultValueVar = New clsDefaultValueVar(gtypConnection, "USER")
            End If


        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub frmUser_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            'Check if record is locked and unlock record if true
            If _eMode = enumFormOpeningMode.modEdit And _typUser.ID > 0 Then clsRecordLock.UnLockRecord(_lLockTypeID, _typUser.ID, gtypConnection)
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

#End Region

#Region "User Command Button Click Procedures"

    Private Sub btnSave_Click(sender As System.Object, e As System.EventArgs) Handles btnSave.Click
        Try

            'Save record to database
            SaveUser()

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub btnClear_Click(sender As System.Object, e As System.EventArgs) Handles btnClear.Click
        Try

            'Check if mode is edit and if so, check if record is locked and unlock record if true and then clear screen
            If _eMode = enumFormOpeningMode.modEdit And _typUser.ID > 0 Then clsRecordLock.UnLockRecord(_lLockTypeID, _typUser.ID, gtypConnection)
            ClearUserDetail(True)

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Close()
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Try

            Dim frmUserGroup As frmUserGroup_ListBox = gchlHandler.ApplicationObject.GetForm("mnuusergroup_listbox")
            Dim result As DialogResult

            'Load the browse form
            result = frmUserGroup.ShowDialog(Me)
            ' Any result other than OK (including cancel) adds nothing.
            If result <> Windows.Forms.DialogResult.OK Then Return

            'Check that the selected user group doesnt already belong to this user
            If IsGroupBelongToUser(frmUserGroup.ID) = TrueFalseErrorType.FalseValue Then

                Dim Row(0) As Object
                Row(0) = frmUserGroup.Code

                Dim treeNode As New LANTAVIA_DX_TreeListNode
                treeNode = tlMemberOf.AppendNode(Row, -1)
                ' Same image index as LoadUserGroupToForm, so added and loaded groups look alike.
                treeNode.StateImageIndex = 27
                ' Tag carries the group ID, the same as nodes loaded from the database.
                treeNode.Tag = frmUserGroup.ID
                treeNode.Checked = False
                treeNode.CheckState = CheckState.Unchecked

            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click

        Try
            With tlMemberOf
                If .FocusedNode IsNot Nothing Then
                    ' Removes the focused group from the list only. Nothing happens if no node has
                    ' focus.
                    .Nodes.RemoveAt(.GetNodeIndex(.FocusedNode))
                End If
            End With
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Sub

#End Region

#Region "User Browse TextBox ID Change Procedure"

    Private Sub txtUsername_ID_Changed(sender As Object, e As EventArgs) Handles txtUsername.ID_Changed


        Try
            Dim strMessage = ""

            'Cancel if no User ID is selected
            If txtUsername.ID = 0 Then Exit Sub

            'Only run if not in entry mode
            If _eMode <> enumFormOpeningMode.modEntry Then

                Dim typAdvSearchOptions As New cls_SearchUser_OptionTypes
                With typAdvSearchOptions
                    .SearchKey = txtUsername.ID
                    .SearchType = SearchUser_Types.enumUserID
                    .ActiveOnly = False
                End With

                'Load the User to be Viewed
                If clsUser.LoadUserDetail(_typUser, typAdvSearchOptions) = TrueFalseErrorType.TrueValue Then

                    '"Backup" Load up User Attributes from database
                    _typOriginalUser = _typUser.Clone

                    ' A restricted logged-in user may open another user for edit only if that user
                    ' is also warehouse-restricted and every one of their warehouses is in the
                    ' logged-in user's own list. View mode is exempt. On refusal _typUser is
                    ' replaced with an empty cls_User, so no part of the refused user is shown.
                    If gchlHandler.SecurityObject.RestrictToWarehouses And _eMode <> enumFormOpeningMode.modView Then

                        'Check user hasn't just been unrestricted from warehouses. If they havent, then check the logged in user doesnt have access to a warehouse that this user has access to
                        Dim lWHID As Long
                        If _typUser.RestrictWarehouses <> YesNoType.enumYes Then
                            gchlHandler.MLMsg_Handler("frmUser_13", Microsoft.VisualBasic.MsgBoxStyle.Exclamation)
                            _typUser = New cls_User
                            Exit Sub
                        Else
                            Dim typWarehouseList As List(Of Long)
                            typWarehouseList = clsUserWarehouse.GetUserWarehouseList("WHERE UserID = " & _typUser.ID, gtypConnection)
                            For Each lWHID In typWarehouseList
                                If Not gchlHandler.SecurityObject.RestrictedWarehousesList.Contains(lWHID) Then
                                    gchlHandler.MLMsg_Handler("frmUser_13", Microsoft.VisualBasic.MsgBoxStyle.Exclamation)
                                    _typUser = New cls_User
                                    Exit Sub
                                End If
                            Next
                        End If
                    End If

                    If _eMode = enumFormOpeningMode.modEdit Then
                        'Check to see if record is locked
                        Select Case clsRecordLock.CheckLock(_lLockTypeID, _typUser.ID, False, gtypConnection, strMessage, "", 0)
                            Case TrueFalseErrorType.False
                                ' Once the lock is held, browse and lookup are turned off. The
                                ' locked user then stays on screen until Clear or closing releases
                                ' the lock.
                                If clsRecordLock.LockRecord(_lLockTypeID, _typUser.ID, gtypConnection, _typUser.Username) Then
                                    btnBrowseCode.Visible = False
                                    txtUsername.SuppressLookup = True
                                    LoadClassToForm()
                                Else
                                    _typUser = New cls_User
                                    Exit Sub
                                End If
                            Case TrueFalseErrorType.True
                                gchlHandler.MLMsg_Handler("stdRecordLocked", Microsoft.VisualBasic.MsgBoxStyle.Exclamation, _typUser.Username)
                                _typUser = New cls_User
                                ' The form goes read-only so the locked record cannot be edited
                                ' here.
                                ChangeReadonly(True)
                            Case TrueFalseErrorType.Error
                                ' The user is dropped, so no lock is taken that Clear or closing could not release.
                                _typUser = New cls_User
                                Exit Sub
                        End Select
                    Else
                        'Change the Mode to Edit
                        btnBrowseCode.Visible = False
                        txtUsername.SuppressLookup = True
                        LoadClassToForm()
                    End If
                End If
            End If
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Sub

#End Region

    Private Sub chkDriver_CheckedChanged(sender As Object, e As EventArgs) Handles chkDriver.CheckedChanged
        ' Unticking also clears the driver so no driver is left linked while the field is locked.
        If chkDriver.Checked = False Then txtDriver.Text = ""
        clsCommonFunctions.ChangeReadonlyAdvTextbox(txtDriver, Not chkDriver.Checked, gtypConnection)
    End Sub

    Private Sub chkRestrictWarehouses_CheckedChanged(sender As Object, e As EventArgs) Handles chkRestrictWarehouses.CheckedChanged

        Try

            'Check & Change the Readonly status of the controls
            If _eMode <> enumFormOpeningMode.modView Then
                clsCommonFunctions.ChangeReadonlyGrid(grdWarehouses, Not chkRestrictWarehouses.Checked, gtypConnection)
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Sub

#Region "Form Specific Procedures"

    Private Sub LoadClassToForm()
        'This routine will load up th information on the object to the form.
        Dim typUser As cls_User

        Try
            'Set User to class object to save a lot of typing
            typUser = _typUser

            'Set Up the User Code and Description
            txtUsername.Code = _typUser.Username

            'Set up User Details fields
            txtName.Text = typUser.Name
            ' Password boxes are always blanked on load; the stored password is never put on the
            ' form.
            txtPassword.Text = ""
            txtConfPassword.Text = ""
            txtAddress.Text = typUser.Address
            txtCity.Text = typUser.City
            txtState.Text = typUser.State
            txtPostCode.Text = typUser.PostCode

            txtCountry.Code = typUser.CountryCode
            txtCountry.Description = typUser.CountryDescription
            txtCountry.ID = typUser.CountryID

            txtTelephone1.Text = typUser.Phone1
            txtTelephone2.Text = typUser.Phone2
            txtMobilePhone.Text = typUser.MobilePhone
            txtFax.Text = typUser.Fax
            txtEmail.Text = typUser.Email
            txtWebsite.Text = typUser.Website
            txtNotes.Text = typUser.Notes

            txtDefaultBranch.ID = typUser.DefaultBranchID
            txtDefaultBranch.PopulateDetails(0)

            txtDefaultWarehouse.ID = typUser.DefaultWarehouseID
            txtDefaultWarehouse.PopulateDetails(0)

            txtDefaultWorkCentre.ID = typUser.DefaultWorkCentreID
            txtDefaultWorkCentre.PopulateDetails(0)

            txtDriver.ID = typUser.DriverID
            txtDriver.PopulateDetails(0)
            ' The driver box is only ever ticked here, never unticked, when a driver is found.
            If txtDriver.Text <> "" Then
                chkDriver.Checked = True
            End If

            txtDefaultDepot.ID = typUser.DefaultDepotID
            txtDefaultDepot.PopulateDetails(0)

            txtAuthorisationLevel.Code = typUser.AuthorisationLevelCode
            txtAuthorisationLevel.Description = typUser.AuthorisationLevelDescription
            txtAuthorisationLevel.ID = typUser.AuthorisationLevelID
            chkPDAUser.Checked = (typUser.PDAUserFlag = YesNoType.enumYes)

            txtSecurityLevel.ID = typUser.SecurityLevelID
            txtSecurityLevel.Code = typUser.SecurityLevelCode
            txtSecurityLevel.Description = typUser.SecurityLevelDescription

            'Set Language Combo to Show Correct Language
            If typUser.DefaultLanguageID = 0 Then
                'Set the Default One to the current one
                typUser.DefaultLanguageID = sysInfo.CurrentLanguageID
            End If
            SetLanguageCombo(typUser.DefaultLanguageID)

            If typUser.Active = YesNoType.enumYes Then
                chkActive.Checked = True
            Else
                chkActive.Checked = False
            End If
            lblLastUpdatedDate.Text = gmlpProcessor.FormatDate(typUser.LastUpdatedDateTime, lblLastUpdatedDate.Tag)

            'Load the Group information.
            LoadUserGroupToForm()

            ' ID 0 is a new record, which is never treated as a super user.
            If typUser.ID = 0 Then
                'If this is a new record we just set the superiser status to false.
                chkSuperUser.Checked = False

            Else
                'Now we check if the Super User flag is set
                chkSuperUser.Checked = gchlHandler.SecurityObject.CheckUserIsSuperuser(typUser.ID, typUser.Username)

            End If

            'Now we Check the Restrict Warehouses Box
            chkRestrictWarehouses.Checked = (typUser.RestrictWarehouses = YesNoType.enumYes)

            'Load The User Warehouses Grid
            grdWarehouses.SQLVariables("%UserID%") = _typUser.ID
            grdWarehouses.RefreshData(False)
            gcmlCommonFunction.SetDefault(CType(grdWarehouses.DataSource, DataView).Table.DataSet, "")

            'Add new warehouses if required
            AddNewWarehouseLine()

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub LoadUserGroupToForm()
        'This routine will fill the user group information on the form with data from the database.
        Dim typSearchOptions As SearchUser_UserGroup_OptionTypes
        Dim dstUserGroup As DataSet
        Dim tblUserGroup As DataTable
        Dim lCount As Long
        Try

            'Clear the treeview box
            InitialiseTreeLists()

            'Get the list of the Groups that the user belongs to.
            With typSearchOptions
                .SearchKey = _typUser.ID
                .SearchType = SearchUser_UserGroup_Types.enumUserID
            End With
            dstUserGroup = GetUser_UserGroupDetail(typSearchOptions)

            'Check if any data was returned
            Select Case gdbcConnector.DatasetIsEmpty(dstUserGroup)
                ' An empty result (TrueValue) leaves the tree empty without any message.
                Case TrueFalseErrorType.FalseValue
                    'Get the table of User Groups returned.
                    tblUserGroup = dstUserGroup.Tables(0)
                    'Fill in the treelist
                    For lCount = 0 To tblUserGroup.Rows.Count - 1

                        Dim Row(0) As Object
                        Row(0) = tblUserGroup.Rows(lCount)("Code")

                        Dim treeNode As LANTAVIA_DX_TreeListNode
                        treeNode = tlMemberOf.AppendNode(Row, -1)
                        treeNode.StateImageIndex = 27
                        treeNode.Tag = tblUserGroup.Rows(lCount)("ID")
                        treeNode.CheckState = CheckState.Unchecked

                    Next
                ' A data error is reported and the tree is left empty.
                Case TrueFalseErrorType.ErrorValue
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, gdbcConnector.GetErrorException, vbCritical)
            End Select

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

#End Region

End Class
