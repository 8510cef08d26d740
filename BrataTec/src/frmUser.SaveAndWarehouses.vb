Imports DBStructure
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Partial Public Class frmUser
	Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form


	''' <summary>
	''' Steps run in this order: validate and copy the form, check the username is unique, confirm
	''' the lock, build the audit text, write the record, audit, unlock, then clear the form. Any
	''' failed step stops the later ones.
	''' </summary>
	Private Sub SaveUser()

		'============================================================
		'Name:		SaveUser
		'Params:	None
		'Returns:	None
		'Desc:		Save or update a user record from this form
		'Created:	03.06.12
		'Modified: 23.10.18	Record lock table added
		'============================================================

		Try

			Dim bOK As Boolean
			Dim strActionDetail As String

			bOK = SaveFormToClass()
			If bOK = False Then Exit Sub

			Select Case clsUser.IsUserExist(_typUser.ID, _typUser.Username)
				Case TrueFalseErrorType.True
					'Username is already in use
					gchlHandler.MLMsg_Handler("frmUser_7", MsgBoxStyle.Exclamation)
					Exit Sub
				Case TrueFalseErrorType.False
					'OK to proceed
			End Select

			If _eMode = enumFormOpeningMode.UpdateMode Then
				' An update is only written while this form still holds the record lock. Otherwise
				' the save stops with nothing changed.
				If clsRecordLock.CheckLock(_lLockTypeID, _typUser.ID, True, gtypConnection, "", "", 0) <> TrueFalseErrorType.True Then
					gchlHandler.MLMsg_Handler("stdNotLockedError", MsgBoxStyle.Exclamation)
					Exit Sub
				End If
			End If

			' The audit difference is taken against the snapshot of the record as loaded, before
			' the database is written.
			strActionDetail = clsAuditLog.GetComparisonResult(_typOriginalUser, _typUser, gtypConnection, "")
			strActionDetail = "Username : " & _typUser.Username & vbNewLine & strActionDetail

			If _eMode = enumFormOpeningMode.UpdateMode Then

				bOK = clsUser.Update_User(_typUser)

				If bOK Then
					' An audit entry is written only when the update succeeded.
					clsAuditLog.AuditLog(ENumAuditLog_SourceName.frmUser, EnumAuditLog_Action.Update, _typUser.ID, strActionDetail, gtypConnection, False)
				End If

			End If

			If _eMode = enumFormOpeningMode.AddMode Then

				bOK = clsUser.Insert_User(_typUser)

				If bOK Then
					' An audit entry is written only when the insert succeeded.
					clsAuditLog.AuditLog(ENumAuditLog_SourceName.frmUser, EnumAuditLog_Action.Add, _typUser.ID, strActionDetail, gtypConnection, False)
				End If

			End If

			If bOK = True Then

				' The lock is released only after a successful update. After a failed save it
				' stays held so the user can retry.
				If _eMode = enumFormOpeningMode.UpdateMode Then clsRecordLock.UnLockRecord(_lLockTypeID, _typUser.ID, gtypConnection)

				'Clear the screen after save
				ClearUserDetail(True)
				txtUsername.Focus()

			End If


		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Returns False at the first failing check, after showing its message and focusing the field
	''' concerned.
	''' </summary>
	Private Function ValidateForm() As Boolean

		'============================================================
		'Name:		ValidateForm
		'Params:	None
		'Returns:	True if form is valid
		'Desc:		Checks the mandatory fields have data
		'						User not already in the database is checked
		'						If Warehouse Restriction is selected then Warehouse list cannot be Blank
		'Created:	03.06.12
		'============================================================

		Try

			If _eMode = enumFormOpeningMode.UpdateMode Then
				If _typUser.ID < 1 Then
					gchlHandler.MLMsg_Handler("frmUser_6", MsgBoxStyle.Exclamation)
					txtUsername.Focus()
					Return False
				End If
			End If

			If txtUsername.Text.Trim = "" Then
				gchlHandler.MLMsg_Handler("frmUser_3", MsgBoxStyle.Exclamation)
				txtUsername.Focus()
				Return False
			End If

			If _eMode = enumFormOpeningMode.AddMode Then
				If txtPassword.Text.Trim = "" Then
					gchlHandler.MLMsg_Handler("frmUser_4", MsgBoxStyle.Exclamation)
					txtPassword.Focus()
					Return False
				End If
			End If

			If txtPassword.Text <> "" Then
				'Only check if the password standard is being enforced if a password has been entered (because we might be in Edit mode)
				If clsClientPreferences.GetClientPrefDefaultID("ENFORCE_PASSWORD_STANDARD", gtypConnection) = clsYesNoVar.Yes(gtypConnection) Then
					Dim cmlFunctions As New CommonLibrary.CommonFunctions
					If cmlFunctions.ValidPassword(txtPassword.Text) = False Then
						gchlHandler.MLMsg_Handler("frmUser_15", MsgBoxStyle.Exclamation)
						txtPassword.Focus()
						Return False
					End If
				End If
			End If

			If txtPassword.Text <> txtConfPassword.Text Then
				gchlHandler.MLMsg_Handler("frmUser_1", MsgBoxStyle.Exclamation)
				txtPassword.Focus()
				Return False
			End If

			If txtCountry.IsExactMatch = False Then
				gchlHandler.MLMsg_Handler("frmUser_2", MsgBoxStyle.Exclamation)
				txtCountry.Focus()
				Return False
			End If

			If txtCountry.ID = 0 And chkSuperUser.Checked = False Then
				gchlHandler.MLMsg_Handler("frmUser_8", MsgBoxStyle.Exclamation)
				txtCountry.Focus()
				Return False
			End If

			'TTP 610 Check that the Driver ID is not already allocated
			If txtDriver.ID <> 0 Then
				' The current user's own ID is excluded so it can keep its driver. In Add mode the
				' ID is 0, so any user already holding this driver blocks the save.
				Dim strLinkedUser As String = clsUser.GetUser(" WHERE DriverID = " & txtDriver.ID & " AND ID <> " & _typUser.ID).Username
				If strLinkedUser <> "" Then
					gchlHandler.MLMsg_Handler("frmUser_9", MsgBoxStyle.Exclamation, strLinkedUser)
					txtDriver.Focus()
					Return False
				End If
			End If

			If txtUsername.Text.Trim <> _typUser._OrigUsername And txtPassword.Text = "" Then
				'The Username has changed but no Password has been entered - need to prompt user
				gchlHandler.MLMsg_Handler("frmUser_10", MsgBoxStyle.Exclamation)
				txtPassword.Focus()
				Return False
			End If

			' A signed-in user who is restricted to warehouses can only save users who are also
			' restricted.
			If gchlHandler.SecurityObject.RestrictToWarehouses = True And chkRestrictWarehouses.Checked = False Then
				gchlHandler.MLMsg_Handler("frmUser_14", MsgBoxStyle.Exclamation)
				chkRestrictWarehouses.Focus()
				Return False
			End If

			Return True

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try

	End Function

	Private Function SaveFormToClass() As Boolean
		'============================================================
		'Name:		SaveFormToClass()
		'Params:	None
		'Returns:	None
		'Desc:		POPULATE IT WITH VALUES
		'Created:	03.06.12
		'Modified:	20.05.20  TTP 1062 Handle blank language list
		'============================================================

		Try

			Dim strPassword As String
			Dim strHashPassword As String

			' Validation runs before any field is copied, so a failure leaves _typUser holding its
			' previous values.
			If ValidateForm() = False Then Return False

			With _typUser

				'field list
				.Username = txtUsername.Text.Trim
				.Name = txtName.Text.Trim
				.Address = txtAddress.Text.Trim
				.City = txtCity.Text.Trim
				.Email = txtEmail.Text.Trim
				.Fax = txtFax.Text.Trim

				'hidden field
				If chkActive.Checked Then
					.Active = YesNoType.Yes
				Else
					.Active = YesNoType.No
				End If
				.MobilePhone = txtMobilePhone.Text.Trim
				.Notes = txtNotes.Text.Trim
				.Phone1 = txtTelephone1.Text.Trim
				.Phone2 = txtTelephone2.Text.Trim
				.PostCode = txtPostCode.Text.Trim
				If chkSuperUser.Checked Then
					' Super users are stored with CountryID -1. This is why ValidateForm lets a
					' super user through with no country selected.
					.CountryID = -1
				Else
					.CountryID = txtCountry.ID
				End If
				.State = txtState.Text.Trim
				.Website = txtWebsite.Text.Trim
				.DefaultBranchID = txtDefaultBranch.ID
				.DefaultDepotID = txtDefaultDepot.ID
				.DefaultWarehouseID = txtDefaultWarehouse.ID
				.DefaultWorkCentreID = txtDefaultWorkCentre.ID
				.DriverID = txtDriver.ID
				.AuthorisationLevelID = txtAuthorisationLevel.ID
				.PDAUserFlag = clsCommonFunctions.BooleanToYesNo(chkPDAUser.Checked, gtypConnection)
				.SecurityLevelID = txtSecurityLevel.ID
				'TTP 984 Changed sense of this flag
				.RestrictWarehouses = clsCommonFunctions.BooleanToYesNo(chkRestrictWarehouses.Checked, gtypConnection)
				._IsSuperUser = chkSuperUser.Checked

				If Val(_typDefaultValueVar.GetValue("SHOW_DEFAULT_LANGUAGE", EnumReturnValue.ReturnValue)) = Val(clsYesNoVar.GetValue(gtypConnection, YesNoType.Yes, ReturnTypes.ID)) Then
					' sysInfo.Languages is 1-based, so combo index 0 maps to Languages(1).
					.DefaultLanguageID = sysInfo.Languages(cmbLanguage.SelectedIndex + 1).ID
				Else
					.DefaultLanguageID = sysInfo.DefaultLanguageID
				End If

				' Element 0 stays at its default value and group IDs start at index 1. For
				' example, two member nodes give an array with upper bound 2, holding the tags in
				' elements 1 and 2.
				ReDim .UserGroupID(0)
				For i As Integer = 0 To tlMemberOf.Nodes.Count - 1
					ReDim Preserve .UserGroupID(UBound(.UserGroupID) + 1)
					.UserGroupID(UBound(.UserGroupID)) = tlMemberOf.Nodes(i).Tag
				Next

				'password
				'check for password being entered or changed
				If txtPassword.Text.Trim <> "" Then
					'create hash password before encrypting because it is stored as plain text
					strPassword = txtPassword.Text.Trim
					' The hash input is the lower-cased username, Chr(253), then the trimmed
					' password. For example, "Admin" with "pw" gives "admin" & Chr(253) & "pw". A
					' renamed user therefore needs a new password, which is why ValidateForm
					' demands one when the username changes.
					strPassword = .Username.ToLower & Chr(253) & strPassword
					' The copy is taken before Encrypt is called on strPassword, so the hash is
					' always built from the plain combined text, whatever Encrypt does to its
					' argument.
					strHashPassword = strPassword

					'TTP 1027 Don't store the password if this flag is set
					If _typDefaultValueVar.GetValue_DefaultValue("DO_NOT_POPULATE_PASSWORD") <> clsYesNoVar.Yes(gtypConnection) Then
						gEncryption.Encrypt(strPassword)
						.Password = strPassword
					End If

					gcmlEncryption.HashText(strHashPassword)
					.PasswordHash = strHashPassword

				End If '/ password

				' A False here aborts the save after the fields above have already been copied
				' into _typUser.
				If SaveWarehouses() = False Then Return False

			End With

			Return True

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try
	End Function

	''' <summary>
	''' Fills _typUser.UserWarehouses from the grid. Returns False if the rows are invalid, or if
	''' the restriction is ticked with no usable warehouse or without the default warehouse in the
	''' list.
	''' </summary>
	Private Function SaveWarehouses() As Boolean
		'============================================================
		'Name:		SaveWarehouses
		'Params:	None
		'Returns:	True if warehouse details saved successfully
		'Desc:		Saves the user warehouse restrictions 
		'			  checks that if the restrict warehouses box is checked then a warehouse must be selected
		'						warehouse restriction records are saved to an array
		'Created:	27.02.08
		'Modified:	23.04.09 Ensure WarehouseID is set to default if the warehouse is no longer restricted
		'						04.06.09 Missing code Restore Warehouse Restriction from Default Preference
		'                 DoEvents added to allow the form to repaint properly
		'						12.03.15 Stop the system crashing if a user doesn't select a warehouse but doesn't set Default Warehouse
		'						30.08.18 TTP 1024 Rewrite to allow the selection of multiple warehouses from the Browse
		'            : 20.12.18 TTP 1079 Set IsDeleted on unchecked records
		'============================================================

		Dim dvGrid As DataView
		Dim lstChecked As New List(Of Long)
		Dim bOK As Boolean = False
		Dim typUserWarehouse As cls_UserWarehouse

		Try

			' If the restriction feature is off, UserWarehouses is left untouched and the save
			' continues.
			If _typDefaultValueVar.GetValue_DefaultValue("SHOW_WAREHOUSE_RESTRICTION") <> clsYesNoVar.Yes(gtypConnection) Then
				Return True
			End If

			dvGrid = grdWarehouses.DataSource

			gcmlCommonFunction.MakeDefault(dvGrid.Table.DataSet, "")
			' The list is rebuilt from the grid on every save, so the grid is the only source of
			' the restrictions.
			_typUser.UserWarehouses.Clear()

			For iCtr As Integer = 0 To dvGrid.Count - 1

				'Check there are no records with a blank WarehouseID - won't be saved
				'	Needed to stop error if no ID is set
				'	If a warehouse is allocated from the Browse then a Code will be entered without an ID
				If dvGrid.Item(iCtr).Item("WarehouseID") = 0 AndAlso dvGrid.Item(iCtr).Item("WarehouseCode").ToString <> "" Then
					clsCommonFunctions.ShowCellError("stdInvalid", gdvWarehouses, "WarehouseCode", iCtr, gtypConnection)
					Return False
				End If

				' Don't save the record if the WarehouseID and the OrigWarehouseID are both 0 - it means the record is new and the user has not entered valid data
				If dvGrid.Item(iCtr).Item("WarehouseID") <> 0 OrElse dvGrid.Item(iCtr).Item("OrigWarehouseID") <> 0 Then
					typUserWarehouse = clsUserWarehouse.Populate_UserWarehouse(dvGrid, gtypConnection, iCtr)

					' Rows are flagged IsDeleted rather than dropped, so existing restriction
					' records are removed on save instead of being left in place.
					If typUserWarehouse.WarehouseID = 0 Or chkRestrictWarehouses.Checked = False Then
						'If can't find a Warehouse then it can't be a restriction so we don't need the record
						'    or if the check box has been unticked then don't need the records
						typUserWarehouse.IsDeleted = True
					Else
						'At least 1 record is still coming through so assume restrictions are wanted
						bOK = True
					End If

					_typUser.UserWarehouses.Add(typUserWarehouse)
					' Deleted rows also add their ID here. While the box is ticked, only rows with
					' WarehouseID 0 are deleted, and the default-warehouse check only looks for
					' IDs above 0, so deleted rows never satisfy it.
					lstChecked.Add(typUserWarehouse.WarehouseID)

				End If

			Next

			If bOK = False And chkRestrictWarehouses.Checked = True Then
				'Restriction requested but no warehouses entered
				gchlHandler.MLMsg_Handler("frmUser_11", MsgBoxStyle.Exclamation)
				Return False
			End If

			'TTP 427 Ensure the Default Warehouse is a member of the list and there is a list of >0 entries
			If chkRestrictWarehouses.Checked = True And txtDefaultWarehouse.ID > 0 And Not lstChecked.Contains(txtDefaultWarehouse.ID) Then
				gchlHandler.MLMsg_Handler("frmUser_12", MsgBoxStyle.Exclamation)
				Return False
			End If

			Return True

		Catch ex As Exception
			' No Return follows, so an error here makes the function return False and the save
			' stops.
			gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' bCleanUserName decides whether the username is cleared along with the other fields.
	''' </summary>
	Private Sub ClearUserDetail(ByVal bCleanUserName As Boolean)
		'============================================================
		'Name:		ClearUserDetail
		'Params:	whether to clear the username field too
		'Returns:	None
		'Desc:		Clear all fields on screen
		'Modified:	21.07.11	Reset fields to default values
		'						10.11.11	Fix crash if default value variable is not populated 
		'						08.12.11 TTP 427 do not reset Driver to < --- N/A --- > 
		'                 Added gridcheck so that extra row isn't inserted if one already exists
		'            18.06.12 TTP 440/TTP 444 Default warehouse and depot blank
		'						27.11.12 TTP 600 Clear Security Level
		'						02.12.13 TTP 610 Enable the Driver Browse button
		'						28.06.18 No-longer read-only on clear if form is in Add mode
		'            20.12.18 TTP 1079 Clear MemberOf TreeList
		'						10.08.21 DV1_ Disabled statement that enables Driver field for adding driver ID
		'============================================================

		Try

			If bCleanUserName Then txtUsername.Text = ""

			'don't enable Username editing if the form is in Add User mode
			If Not _eMode = enumFormOpeningMode.AddMode Then
				'Clear button doesn't annul the read-only set by REDGATE
				btnBrowseCode.Visible = True
				txtUsername.SuppressLookup = False
			End If

			txtPassword.Text = ""
			txtConfPassword.Text = ""
			txtName.Text = ""
			txtAddress.Text = ""
			txtCity.Text = ""
			txtState.Text = ""
			txtPostCode.Text = ""
			txtCountry.Text = ""
			txtAuthorisationLevel.Text = ""
			' With ID at 0, Update mode rejects a save until a user is loaded again.
			_typUser.ID = 0
			_typUser.CountryID = 0
			_typUser.AuthorisationLevelID = 0
			txtTelephone1.Text = ""
			txtTelephone2.Text = ""
			txtMobilePhone.Text = ""
			txtFax.Text = ""
			txtEmail.Text = ""
			txtWebsite.Text = ""
			txtNotes.Text = ""
			lblLastUpdatedDate.Text = ""
			chkActive.Checked = True
			txtDefaultBranch.Text = ""
			txtDefaultWarehouse.Text = ""
			txtDefaultWorkCentre.Text = ""
			txtDefaultDepot.Text = ""
			chkPDAUser.Checked = False
			txtSecurityLevel.Text = ""
			chkDriver.Checked = False
			txtDriver.Text = ""
			clsCommonFunctions.ChangeReadonlyAdvTextbox(txtDriver, True, gtypConnection)
			chkSuperUser.Checked = False
			chkRestrictWarehouses.Checked = False

			If Not grdWarehouses.DataSource Is Nothing Then
				' The rows are emptied in place, so the grid keeps its binding. Add mode gets one
				' blank row back for entry.
				CType(grdWarehouses.DataSource, DataView).Table.Rows.Clear()
				If _eMode = enumFormOpeningMode.AddMode Then
					AddNewWarehouseLine()
				End If
				grdWarehouses.RefreshDataSource()
			End If

			SetLanguageCombo()

			tlMemberOf.Nodes.Clear()

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub ChangeReadonly(ByVal bMakeReadonly As Boolean)
		'============================================================
		'Name:		ChangeReadonly
		'Returns:	None
		'Desc:		Change form to settings preferred
		'Created:	21.03.14
		'============================================================
		Try

			'Make form read only
			clsCommonFunctions.ChangeReadonlyForm(Me, bMakeReadonly, gtypConnection)

			'TTP 936 Can't make the key read-only - always changing the User!
			If bMakeReadonly = True Then
				' The username and its browse button stay usable on a read-only form so that
				' another user can still be picked.
				clsCommonFunctions.ChangeReadonlyTextbox(txtUsername, False, gtypConnection)
				btnBrowseCode.Enabled = True
			End If

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	Private Function IsGroupBelongToUser(ByVal _UserGroupID As Long) As TrueFalseErrorType
		'============================================================
		'Name:		IsGroupBelongToUser
		'Params:	_UserGroupID
		'Returns:	True if the passed user group ID is in the user's group list
		'Desc:		Used for finding the group ID
		'Created:	03.06.12
		'============================================================

		Try

			With tlMemberOf
				For iCtr As Integer = 0 To .Nodes.Count - 1
					If .Nodes(iCtr).Tag = _UserGroupID Then
						Return TrueFalseErrorType.True
					End If
				Next
			End With

			' Errors also return False, so callers cannot tell an error apart from a non-member.
			Return TrueFalseErrorType.False

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return TrueFalseErrorType.False
		End Try
	End Function

	Private Sub SetLanguageCombo(Optional ByVal lLanguageID As Long = 0)
		'============================================================
		'Name:		SetLanguageCombo
		'============================================================

		Try

			' A value of 0 means "use the current session language".
			If lLanguageID = 0 Then lLanguageID = sysInfo.CurrentLanguageID

			' Combo positions are one less than the array index, so Languages(3) selects index 2.
			' If no language matches, the current selection is unchanged.
			For iCtr As Integer = 1 To UBound(sysInfo.Languages)
				If sysInfo.Languages(iCtr).ID = lLanguageID Then
					cmbLanguage.SelectedIndex = iCtr - 1
				End If
			Next
		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub AddNewWarehouseLine()
		'============================================================
		'Name:		AddNewWarehouseLine
		'Params:	None
		'Returns:	None
		'Desc:		If last line has data, then add a new blank line to grid
		'============================================================
		Try

			Dim dv As DataView
			Dim dr As DataRow

			dv = grdWarehouses.DataSource

			'Are we ok to add a blank line?
			'Only add blank line if all other lines full'ish
			If dv.Count = 0 OrElse Val(dv.Item(dv.Count - 1).Item("WarehouseID").ToString) > 0 Then
				dr = dv.Table.NewRow
				dv.Table.Rows.Add(dr)
			End If

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub gdvWarehouses_CellValueChanged(ByVal sender As System.Object, ByVal e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs) Handles gdvWarehouses.CellValueChanged
		Try

			If _bIsLoading Or _eMode = enumFormOpeningMode.AuditMode Or grdWarehouses.DataSource Is Nothing Then Exit Sub
			' Editing rows or adding a line here raises CellValueChanged again. This flag makes
			' those nested calls exit at the guard above.
			_bIsLoading = True								'Stop event firing multiple times

			'MAKE SURE COMBO EDIT IS CLOSED BEFORE SAVING	 
			If gdvWarehouses.ActiveEditor IsNot Nothing Then
				' Closing the editor first posts the pending value into the row before it is
				' handled.
				gdvWarehouses.CloseEditor()
			End If

			Select Case e.Column.FieldName
				Case "WarehouseCode"
					WarehouseCode_ValueChanged(sender, e)
				Case Else

					Exit Select
			End Select

			AddNewWarehouseLine()
			_bIsLoading = False

			grdWarehouses.RefreshDataSource()

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			' The flag is cleared on error too, so one failure does not leave the grid ignoring
			' every later edit.
			_bIsLoading = False
		End Try

	End Sub

	'Process Grid Key
	Private Sub grdWarehouses_ProcessGridKey(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles grdWarehouses.ProcessGridKey
		Try

			If _eMode = enumFormOpeningMode.AuditMode Or _bIsLoading = True Then Exit Sub

			' The browse key is ignored whenever the grid cannot be edited.
			If gdvWarehouses.OptionsBehavior.Editable = False Or gdvWarehouses.OptionsBehavior.ReadOnly Then Exit Sub

			'If The current cell is read only then exit
			If gdvWarehouses.FocusedColumn.ReadOnly Then Exit Sub

			If gcmlCommonFunction.IsBrowseKeyPressed(e) Then

				If gdvWarehouses.ActiveEditor IsNot Nothing Then
					gdvWarehouses.CloseEditor()
				End If

				_bIsLoading = True
				'Prevent additional processing of key press
				e.Handled = True

				Select Case gdvWarehouses.FocusedColumn.FieldName
					Case "WarehouseCode"
						WarehouseCode_KeyDown(sender, e)
                    Case Else
                        Exit Select
                End Select

				AddNewWarehouseLine()
				_bIsLoading = False

				grdWarehouses.RefreshDataSource()
			End If

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			_bIsLoading = False
		End Try

	End Sub

	Private Sub gdvWarehouses_ShownEditor(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles gdvWarehouses.ShownEditor
		Try

			'TTP 1024 Exclude non-grid readonly as well
			If gdvWarehouses.OptionsBehavior.ReadOnly Then Exit Sub

			' Read-only columns get the normal window colour, and only the browse column is shown
			' in the browse colour.
			If gdvWarehouses.FocusedColumn.ReadOnly = True Then
				gdvWarehouses.ActiveEditor.BackColor = SystemColors.Window
				Return
			End If

			Select Case gdvWarehouses.FocusedColumn.FieldName
				Case "WarehouseCode"
					gdvWarehouses.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(gtypConnection)
                Case Else
                    gdvWarehouses.ActiveEditor.BackColor = SystemColors.Window
            End Select

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub
Private Sub WarehouseCode_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
		Try

			If grdWarehouses.ReadOnly Then Exit Sub

			LoadWarehouseDetails(True)

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub
End Class
