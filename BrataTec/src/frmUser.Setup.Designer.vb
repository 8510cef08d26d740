Partial Class frmUser
	Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUser))
		Dim UISettings1 As LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings = New LANTAVIA_DX_TreeList.cls_MachineProfile_UISettings
		btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button
		btnSave = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button
		txtNotes = New LANTAVIA_DX_Controls.LANTAVIA_DX_Memobox
		txtWebsite = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
		txtEmail = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
		txtFax = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
		txtMobilePhone = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
		txtCountry = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
		btnBrowseCountry = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button
		txtTelephone2 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
		txtTelephone1 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
		txtPostCode = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
		txtState = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
		txtCity = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
		txtAddress = New LANTAVIA_DX_Controls.LANTAVIA_DX_Memobox
		txtConfPassword = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
		txtPassword = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
		txtUsername = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
		btnBrowseCode = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button
		lblNotes = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		lblWebsite = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		lblEmail = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		lblFax = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		lblMobilePhone = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		lblTelephone2 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		lblTelephone1 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		lblCountry = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		lblPostcode = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		lblState = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		lblCity = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		lblConfirmPassword = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		lblAddress = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		lblPassword = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		lblUsername = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		chkActive = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
		txtName = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
		lblName = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		lblLastUpdatedDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		lblLastUpdated = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		ImgLstMember = New System.Windows.Forms.ImageList(components)
		Panel1 = New LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
		btnClear = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button
		tlMemberOf = New LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList
		lblMemberOf = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		btnRemove = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button
		btnAdd = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button
		lblDefaultBranch = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		btnBrowseDefaultBranch = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button
		txtDefaultBranch = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
		lblDefaultWarehouse = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		btnBrowseDefaultWarehouse = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button
		txtDefaultWarehouse = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
		lblDefaultDepot = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		btnBrowseDefaultDepot = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button
		txtDefaultDepot = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
		txtAuthorisationLevel = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
		btnBrowseAuthorisationLevel = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button
		lblAuthorisationLevel = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		chkPDAUser = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
		lblDefaultLanguage = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		cmbLanguage = New LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox
		txtSecurityLevel = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
		btnBrowseSecurityLevel = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button
		lblSecurityLevel = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		lblDefaultWorkCentre = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label
		btnBrowseDefaultWorkCentre = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button
		txtDefaultWorkCentre = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
		btnBrowseDriver = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button
		txtDriver = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
		chkDriver = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
		chkSuperUser = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
		chkRestrictWarehouses = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
		grdWarehouses = New LANTAVIAGrid.XtraDBGrid
		gdvWarehouses = New LANTAVIAGrid.XtraDBGridView
		CType(txtNotes.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtWebsite.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtEmail.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtFax.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtMobilePhone.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtCountry.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtTelephone2.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtTelephone1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtPostCode.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtState.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtCity.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtAddress.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtConfPassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtPassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtUsername.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(chkActive.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Panel1, System.ComponentModel.ISupportInitialize).BeginInit()
		Panel1.SuspendLayout()
		CType(tlMemberOf, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtDefaultBranch.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtDefaultWarehouse.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtDefaultDepot.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtAuthorisationLevel.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(chkPDAUser.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(cmbLanguage.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtSecurityLevel.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtDefaultWorkCentre.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(txtDriver.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(chkDriver.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(chkSuperUser.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(chkRestrictWarehouses.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(grdWarehouses, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(gdvWarehouses, System.ComponentModel.ISupportInitialize).BeginInit()
		SuspendLayout()
		' 
		' btnExit
		' 
		btnExit.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
		btnExit.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		btnExit.Appearance.Options.UseFont = True
		btnExit.Appearance.Options.UseTextOptions = True
		btnExit.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
		btnExit.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		btnExit.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		btnExit.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		btnExit.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
		btnExit.Location = New System.Drawing.Point(751, 9)
		btnExit.Name = "btnExit"
		btnExit.Size = New System.Drawing.Size(72, 25)
		btnExit.TabIndex = 2
		btnExit.Text = "E&xit"
		btnExit.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		btnExit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		' 
		' btnSave
		' 
		btnSave.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
		btnSave.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		btnSave.Appearance.Options.UseFont = True
		btnSave.Appearance.Options.UseTextOptions = True
		btnSave.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
		btnSave.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		btnSave.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		btnSave.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		btnSave.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
		btnSave.Location = New System.Drawing.Point(590, 9)
		btnSave.Name = "btnSave"
		btnSave.Size = New System.Drawing.Size(72, 25)
		btnSave.TabIndex = 0
		btnSave.Text = "&Save"
		btnSave.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		btnSave.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		' 
		' txtNotes
		' 
		txtNotes.HideSelection = True
		txtNotes.Location = New System.Drawing.Point(448, 157)
		txtNotes.MaxLength = 0
		txtNotes.MinLength = 0
		txtNotes.Multiline = True
		txtNotes.Name = "txtNotes"
		txtNotes.Properties.Appearance.Options.UseTextOptions = True
		txtNotes.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtNotes.Required = False
		txtNotes.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
		txtNotes.Size = New System.Drawing.Size(200, 125)
		txtNotes.TabIndex = 51
		txtNotes.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		txtNotes.WordWrap = True
		' 
		' txtWebsite
		' 
		txtWebsite.DisableMoveToNextField = False
		txtWebsite.HideSelection = True
		txtWebsite.Location = New System.Drawing.Point(448, 131)
		txtWebsite.MaxLength = 250
		txtWebsite.MinLength = 0
		txtWebsite.Name = "txtWebsite"
		txtWebsite.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtWebsite.Properties.Appearance.Options.UseTextOptions = True
		txtWebsite.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtWebsite.Properties.MaxLength = 250
		txtWebsite.Required = False
		txtWebsite.ShortcutsEnabled = True
		txtWebsite.Size = New System.Drawing.Size(200, 20)
		txtWebsite.TabIndex = 49
		txtWebsite.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' txtEmail
		' 
		txtEmail.DisableMoveToNextField = False
		txtEmail.HideSelection = True
		txtEmail.Location = New System.Drawing.Point(448, 106)
		txtEmail.MaxLength = 250
		txtEmail.MinLength = 0
		txtEmail.Name = "txtEmail"
		txtEmail.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtEmail.Properties.Appearance.Options.UseTextOptions = True
		txtEmail.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtEmail.Properties.MaxLength = 250
		txtEmail.Required = False
		txtEmail.ShortcutsEnabled = True
		txtEmail.Size = New System.Drawing.Size(200, 20)
		txtEmail.TabIndex = 47
		txtEmail.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' txtFax
		' 
		txtFax.DisableMoveToNextField = False
		txtFax.HideSelection = True
		txtFax.Location = New System.Drawing.Point(448, 80)
		txtFax.MaxLength = 250
		txtFax.MinLength = 0
		txtFax.Name = "txtFax"
		txtFax.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtFax.Properties.Appearance.Options.UseTextOptions = True
		txtFax.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtFax.Properties.MaxLength = 250
		txtFax.Required = False
		txtFax.ShortcutsEnabled = True
		txtFax.Size = New System.Drawing.Size(200, 20)
		txtFax.TabIndex = 45
		txtFax.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' txtMobilePhone
		' 
		txtMobilePhone.DisableMoveToNextField = False
		txtMobilePhone.HideSelection = True
		txtMobilePhone.Location = New System.Drawing.Point(448, 54)
		txtMobilePhone.MaxLength = 250
		txtMobilePhone.MinLength = 0
		txtMobilePhone.Name = "txtMobilePhone"
		txtMobilePhone.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtMobilePhone.Properties.Appearance.Options.UseTextOptions = True
		txtMobilePhone.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtMobilePhone.Properties.MaxLength = 250
		txtMobilePhone.Required = False
		txtMobilePhone.ShortcutsEnabled = True
		txtMobilePhone.Size = New System.Drawing.Size(200, 20)
		txtMobilePhone.TabIndex = 43
		txtMobilePhone.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' txtCountry
		' 
		txtCountry.AlwaysExactMatch = False
		txtCountry.BrowseButton = btnBrowseCountry
		txtCountry.BrowseButtonExist = True
		txtCountry.Code = ""
		txtCountry.Description = ""
		txtCountry.DetailsObject = Nothing
		txtCountry.DisableMoveToNextField = False
		txtCountry.DoNotBrowseEmpty = False
		txtCountry.EditValue = ""
		txtCountry.HideSelection = True
		txtCountry.ID = CType(0, Long)
		txtCountry.ImageBrowseButton = Nothing
		txtCountry.Location = New System.Drawing.Point(136, 280)
		txtCountry.MaxLength = 0
		txtCountry.MenuName = ""
		txtCountry.MinLength = 0
		txtCountry.Mode = LANTAVIA_DX_Controls.DisplayMode.TextEntryAndListboxSelection
		txtCountry.Name = "txtCountry"
		txtCountry.NumericValue = 0R
		txtCountry.ParamName = "COUNTRY"
		txtCountry.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtCountry.Properties.Appearance.Options.UseTextOptions = True
		txtCountry.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtCountry.Required = False
		txtCountry.SearchField1Value = ""
		txtCountry.SearchField2Value = ""
		txtCountry.ShortcutsEnabled = True
		txtCountry.ShowButtonTooltip = False
		txtCountry.Size = New System.Drawing.Size(183, 20)
		txtCountry.SuppressLookup = False
		txtCountry.TabIndex = 18
		txtCountry.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' btnBrowseCountry
		' 
		btnBrowseCountry.Appearance.Options.UseTextOptions = True
		btnBrowseCountry.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
		btnBrowseCountry.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		btnBrowseCountry.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		btnBrowseCountry.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		btnBrowseCountry.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
		btnBrowseCountry.Location = New System.Drawing.Point(323, 280)
		btnBrowseCountry.Name = "btnBrowseCountry"
		btnBrowseCountry.Size = New System.Drawing.Size(24, 22)
		btnBrowseCountry.TabIndex = 19
		btnBrowseCountry.Text = "..."
		btnBrowseCountry.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		btnBrowseCountry.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		' 
		' txtTelephone2
		' 
		txtTelephone2.DisableMoveToNextField = False
		txtTelephone2.HideSelection = True
		txtTelephone2.Location = New System.Drawing.Point(448, 28)
		txtTelephone2.MaxLength = 250
		txtTelephone2.MinLength = 0
		txtTelephone2.Name = "txtTelephone2"
		txtTelephone2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtTelephone2.Properties.Appearance.Options.UseTextOptions = True
		txtTelephone2.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtTelephone2.Properties.MaxLength = 250
		txtTelephone2.Required = False
		txtTelephone2.ShortcutsEnabled = True
		txtTelephone2.Size = New System.Drawing.Size(200, 20)
		txtTelephone2.TabIndex = 41
		txtTelephone2.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' txtTelephone1
		' 
		txtTelephone1.DisableMoveToNextField = False
		txtTelephone1.HideSelection = True
		txtTelephone1.Location = New System.Drawing.Point(448, 2)
		txtTelephone1.MaxLength = 250
		txtTelephone1.MinLength = 0
		txtTelephone1.Name = "txtTelephone1"
		txtTelephone1.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtTelephone1.Properties.Appearance.Options.UseTextOptions = True
		txtTelephone1.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtTelephone1.Properties.MaxLength = 250
		txtTelephone1.Required = False
		txtTelephone1.ShortcutsEnabled = True
		txtTelephone1.Size = New System.Drawing.Size(200, 20)
		txtTelephone1.TabIndex = 39
		txtTelephone1.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' txtPostCode
		' 
		txtPostCode.DisableMoveToNextField = False
		txtPostCode.HideSelection = True
		txtPostCode.Location = New System.Drawing.Point(136, 255)
		txtPostCode.MaxLength = 15
		txtPostCode.MinLength = 0
		txtPostCode.Name = "txtPostCode"
		txtPostCode.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtPostCode.Properties.Appearance.Options.UseTextOptions = True
		txtPostCode.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtPostCode.Properties.MaxLength = 15
		txtPostCode.Required = False
		txtPostCode.ShortcutsEnabled = True
		txtPostCode.Size = New System.Drawing.Size(183, 20)
		txtPostCode.TabIndex = 16
		txtPostCode.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' txtState
		' 
		txtState.DisableMoveToNextField = False
		txtState.HideSelection = True
		txtState.Location = New System.Drawing.Point(136, 231)
		txtState.MaxLength = 250
		txtState.MinLength = 0
		txtState.Name = "txtState"
		txtState.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtState.Properties.Appearance.Options.UseTextOptions = True
		txtState.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtState.Properties.MaxLength = 250
		txtState.Required = False
		txtState.ShortcutsEnabled = True
		txtState.Size = New System.Drawing.Size(183, 20)
		txtState.TabIndex = 14
		txtState.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' txtCity
		' 
		txtCity.DisableMoveToNextField = False
		txtCity.HideSelection = True
		txtCity.Location = New System.Drawing.Point(136, 206)
		txtCity.MaxLength = 250
		txtCity.MinLength = 0
		txtCity.Name = "txtCity"
		txtCity.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtCity.Properties.Appearance.Options.UseTextOptions = True
		txtCity.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtCity.Properties.MaxLength = 250
		txtCity.Required = False
		txtCity.ShortcutsEnabled = True
		txtCity.Size = New System.Drawing.Size(183, 20)
		txtCity.TabIndex = 12
		txtCity.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' txtAddress
		' 
		txtAddress.HideSelection = True
		txtAddress.Location = New System.Drawing.Point(136, 106)
		txtAddress.MaxLength = 0
		txtAddress.MinLength = 0
		txtAddress.Multiline = True
		txtAddress.Name = "txtAddress"
		txtAddress.Properties.Appearance.Options.UseTextOptions = True
		txtAddress.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtAddress.Required = False
		txtAddress.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
		txtAddress.Size = New System.Drawing.Size(183, 94)
		txtAddress.TabIndex = 10
		txtAddress.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		txtAddress.WordWrap = True
		' 
		' txtConfPassword
		' 
		txtConfPassword.DisableMoveToNextField = False
		txtConfPassword.HideSelection = True
		txtConfPassword.Location = New System.Drawing.Point(136, 54)
		txtConfPassword.MaxLength = 20
		txtConfPassword.MinLength = 0
		txtConfPassword.Name = "txtConfPassword"
		txtConfPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
		txtConfPassword.Properties.Appearance.Options.UseTextOptions = True
		txtConfPassword.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtConfPassword.Properties.MaxLength = 20
		txtConfPassword.Properties.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
		txtConfPassword.Required = False
		txtConfPassword.ShortcutsEnabled = True
		txtConfPassword.Size = New System.Drawing.Size(183, 20)
		txtConfPassword.TabIndex = 6
		txtConfPassword.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' txtPassword
		' 
		txtPassword.DisableMoveToNextField = False
		txtPassword.HideSelection = True
		txtPassword.Location = New System.Drawing.Point(136, 28)
		txtPassword.MaxLength = 20
		txtPassword.MinLength = 0
		txtPassword.Name = "txtPassword"
		txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
		txtPassword.Properties.Appearance.Options.UseTextOptions = True
		txtPassword.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtPassword.Properties.MaxLength = 20
		txtPassword.Properties.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
		txtPassword.Required = False
		txtPassword.ShortcutsEnabled = True
		txtPassword.Size = New System.Drawing.Size(183, 20)
		txtPassword.TabIndex = 4
		txtPassword.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' txtUsername
		' 
		txtUsername.AlwaysExactMatch = False
		txtUsername.BrowseButton = btnBrowseCode
		txtUsername.BrowseButtonExist = True
		txtUsername.Code = ""
		txtUsername.Description = ""
		txtUsername.DetailsObject = Nothing
		txtUsername.DisableMoveToNextField = False
		txtUsername.DoNotBrowseEmpty = False
		txtUsername.EditValue = ""
		txtUsername.HideSelection = True
		txtUsername.ID = CType(0, Long)
		txtUsername.ImageBrowseButton = Nothing
		txtUsername.Location = New System.Drawing.Point(136, 2)
		txtUsername.MaxLength = 20
		txtUsername.MenuName = "mnuUserListbox"
		txtUsername.MinLength = 0
		txtUsername.Mode = LANTAVIA_DX_Controls.DisplayMode.ListBoxOnly
		txtUsername.Name = "txtUsername"
		txtUsername.NumericValue = 0R
		txtUsername.ParamName = ""
		txtUsername.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtUsername.Properties.Appearance.Options.UseTextOptions = True
		txtUsername.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtUsername.Properties.MaxLength = 20
		txtUsername.Required = False
		txtUsername.SearchField1Value = ""
		txtUsername.SearchField2Value = ""
		txtUsername.ShortcutsEnabled = True
		txtUsername.ShowButtonTooltip = False
		txtUsername.Size = New System.Drawing.Size(183, 20)
		txtUsername.SuppressLookup = False
		txtUsername.TabIndex = 1
		txtUsername.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' btnBrowseCode
		' 
		btnBrowseCode.Appearance.Options.UseTextOptions = True
		btnBrowseCode.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
		btnBrowseCode.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		btnBrowseCode.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		btnBrowseCode.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		btnBrowseCode.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
		btnBrowseCode.Location = New System.Drawing.Point(323, 2)
		btnBrowseCode.Name = "btnBrowseCode"
		btnBrowseCode.Size = New System.Drawing.Size(24, 22)
		btnBrowseCode.TabIndex = 2
		btnBrowseCode.Text = "..."
		btnBrowseCode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		btnBrowseCode.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		' 
		' lblNotes
		' 
		lblNotes.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblNotes.Appearance.Options.UseFont = True
		lblNotes.Appearance.Options.UseTextOptions = True
		lblNotes.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblNotes.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblNotes.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblNotes.Image = Nothing
		lblNotes.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblNotes.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblNotes.Location = New System.Drawing.Point(360, 157)
		lblNotes.Name = "lblNotes"
		lblNotes.Size = New System.Drawing.Size(80, 26)
		lblNotes.TabIndex = 50
		lblNotes.Text = "Notes"
		lblNotes.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' lblWebsite
		' 
		lblWebsite.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblWebsite.Appearance.Options.UseFont = True
		lblWebsite.Appearance.Options.UseTextOptions = True
		lblWebsite.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblWebsite.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblWebsite.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblWebsite.Image = Nothing
		lblWebsite.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblWebsite.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblWebsite.Location = New System.Drawing.Point(360, 131)
		lblWebsite.Name = "lblWebsite"
		lblWebsite.Size = New System.Drawing.Size(80, 22)
		lblWebsite.TabIndex = 48
		lblWebsite.Text = "Website"
		lblWebsite.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' lblEmail
		' 
		lblEmail.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblEmail.Appearance.Options.UseFont = True
		lblEmail.Appearance.Options.UseTextOptions = True
		lblEmail.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblEmail.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblEmail.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblEmail.Image = Nothing
		lblEmail.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblEmail.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblEmail.Location = New System.Drawing.Point(360, 106)
		lblEmail.Name = "lblEmail"
		lblEmail.Size = New System.Drawing.Size(80, 21)
		lblEmail.TabIndex = 46
		lblEmail.Text = "Email"
		lblEmail.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' lblFax
		' 
		lblFax.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblFax.Appearance.Options.UseFont = True
		lblFax.Appearance.Options.UseTextOptions = True
		lblFax.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblFax.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblFax.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblFax.Image = Nothing
		lblFax.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblFax.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblFax.Location = New System.Drawing.Point(360, 80)
		lblFax.Name = "lblFax"
		lblFax.Size = New System.Drawing.Size(80, 21)
		lblFax.TabIndex = 44
		lblFax.Text = "Fax"
		lblFax.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' lblMobilePhone
		' 
		lblMobilePhone.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblMobilePhone.Appearance.Options.UseFont = True
		lblMobilePhone.Appearance.Options.UseTextOptions = True
		lblMobilePhone.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblMobilePhone.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblMobilePhone.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblMobilePhone.Image = Nothing
		lblMobilePhone.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblMobilePhone.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblMobilePhone.Location = New System.Drawing.Point(360, 54)
		lblMobilePhone.Name = "lblMobilePhone"
		lblMobilePhone.Size = New System.Drawing.Size(80, 21)
		lblMobilePhone.TabIndex = 42
		lblMobilePhone.Text = "Mobile Phone"
		lblMobilePhone.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' lblTelephone2
		' 
		lblTelephone2.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblTelephone2.Appearance.Options.UseFont = True
		lblTelephone2.Appearance.Options.UseTextOptions = True
		lblTelephone2.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblTelephone2.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblTelephone2.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblTelephone2.Image = Nothing
		lblTelephone2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblTelephone2.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblTelephone2.Location = New System.Drawing.Point(360, 28)
		lblTelephone2.Name = "lblTelephone2"
		lblTelephone2.Size = New System.Drawing.Size(80, 22)
		lblTelephone2.TabIndex = 40
		lblTelephone2.Text = "Telephone 2"
		lblTelephone2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' lblTelephone1
		' 
		lblTelephone1.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblTelephone1.Appearance.Options.UseFont = True
		lblTelephone1.Appearance.Options.UseTextOptions = True
		lblTelephone1.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblTelephone1.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblTelephone1.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblTelephone1.Image = Nothing
		lblTelephone1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblTelephone1.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblTelephone1.Location = New System.Drawing.Point(360, 2)
		lblTelephone1.Name = "lblTelephone1"
		lblTelephone1.Size = New System.Drawing.Size(80, 22)
		lblTelephone1.TabIndex = 38
		lblTelephone1.Text = "Telephone 1"
		lblTelephone1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' lblCountry
		' 
		lblCountry.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblCountry.Appearance.Options.UseFont = True
		lblCountry.Appearance.Options.UseTextOptions = True
		lblCountry.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblCountry.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblCountry.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblCountry.Image = Nothing
		lblCountry.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblCountry.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblCountry.Location = New System.Drawing.Point(16, 280)
		lblCountry.Name = "lblCountry"
		lblCountry.Size = New System.Drawing.Size(112, 22)
		lblCountry.TabIndex = 17
		lblCountry.Text = "Country"
		lblCountry.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' lblPostcode
		' 
		lblPostcode.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblPostcode.Appearance.Options.UseFont = True
		lblPostcode.Appearance.Options.UseTextOptions = True
		lblPostcode.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblPostcode.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblPostcode.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblPostcode.Image = Nothing
		lblPostcode.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblPostcode.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblPostcode.Location = New System.Drawing.Point(16, 255)
		lblPostcode.Name = "lblPostcode"
		lblPostcode.Size = New System.Drawing.Size(112, 22)
		lblPostcode.TabIndex = 15
		lblPostcode.Text = "Postcode"
		lblPostcode.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' lblState
		' 
		lblState.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblState.Appearance.Options.UseFont = True
		lblState.Appearance.Options.UseTextOptions = True
		lblState.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblState.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblState.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblState.Image = Nothing
		lblState.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblState.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblState.Location = New System.Drawing.Point(16, 231)
		lblState.Name = "lblState"
		lblState.Size = New System.Drawing.Size(112, 21)
		lblState.TabIndex = 13
		lblState.Text = "State"
		lblState.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' lblCity
		' 
		lblCity.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblCity.Appearance.Options.UseFont = True
		lblCity.Appearance.Options.UseTextOptions = True
		lblCity.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblCity.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblCity.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblCity.Image = Nothing
		lblCity.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblCity.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblCity.Location = New System.Drawing.Point(16, 206)
		lblCity.Name = "lblCity"
		lblCity.Size = New System.Drawing.Size(112, 21)
		lblCity.TabIndex = 11
		lblCity.Text = "City"
		lblCity.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' lblConfirmPassword
		' 
		lblConfirmPassword.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblConfirmPassword.Appearance.Options.UseFont = True
		lblConfirmPassword.Appearance.Options.UseTextOptions = True
		lblConfirmPassword.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblConfirmPassword.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblConfirmPassword.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblConfirmPassword.Image = Nothing
		lblConfirmPassword.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblConfirmPassword.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblConfirmPassword.Location = New System.Drawing.Point(16, 54)
		lblConfirmPassword.Name = "lblConfirmPassword"
		lblConfirmPassword.Size = New System.Drawing.Size(112, 21)
		lblConfirmPassword.TabIndex = 5
		lblConfirmPassword.Text = "Confirm Password"
		lblConfirmPassword.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' lblAddress
		' 
		lblAddress.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblAddress.Appearance.Options.UseFont = True
		lblAddress.Appearance.Options.UseTextOptions = True
		lblAddress.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblAddress.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblAddress.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblAddress.Image = Nothing
		lblAddress.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblAddress.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblAddress.Location = New System.Drawing.Point(16, 106)
		lblAddress.Name = "lblAddress"
		lblAddress.Size = New System.Drawing.Size(112, 25)
		lblAddress.TabIndex = 9
		lblAddress.Text = "Address"
		lblAddress.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' lblPassword
		' 
		lblPassword.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblPassword.Appearance.Options.UseFont = True
		lblPassword.Appearance.Options.UseTextOptions = True
		lblPassword.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblPassword.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblPassword.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblPassword.Image = Nothing
		lblPassword.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblPassword.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblPassword.Location = New System.Drawing.Point(16, 28)
		lblPassword.Name = "lblPassword"
		lblPassword.Size = New System.Drawing.Size(112, 22)
		lblPassword.TabIndex = 3
		lblPassword.Text = "Password"
		lblPassword.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' lblUsername
		' 
		lblUsername.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblUsername.Appearance.Options.UseFont = True
		lblUsername.Appearance.Options.UseTextOptions = True
		lblUsername.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblUsername.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblUsername.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblUsername.Image = Nothing
		lblUsername.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblUsername.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblUsername.Location = New System.Drawing.Point(16, 2)
		lblUsername.Name = "lblUsername"
		lblUsername.Size = New System.Drawing.Size(112, 22)
		lblUsername.TabIndex = 0
		lblUsername.Text = "Username"
		lblUsername.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' chkActive
		' 
		chkActive.AutoCheck = True
		chkActive.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
		chkActive.EditValue = True
		chkActive.Location = New System.Drawing.Point(16, 13)
		chkActive.Name = "chkActive"
		chkActive.Properties.Appearance.Options.UseTextOptions = True
		chkActive.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		chkActive.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		chkActive.Properties.Caption = "Active"
		chkActive.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
		chkActive.Size = New System.Drawing.Size(88, 20)
		chkActive.TabIndex = 3
		chkActive.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		' 
		' txtName
		' 
		txtName.DisableMoveToNextField = False
		txtName.HideSelection = True
		txtName.Location = New System.Drawing.Point(136, 81)
		txtName.MaxLength = 150
		txtName.MinLength = 0
		txtName.Name = "txtName"
		txtName.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtName.Properties.Appearance.Options.UseTextOptions = True
		txtName.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtName.Properties.MaxLength = 150
		txtName.Required = False
		txtName.ShortcutsEnabled = True
		txtName.Size = New System.Drawing.Size(183, 20)
		txtName.TabIndex = 8
		txtName.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' lblName
		' 
		lblName.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblName.Appearance.Options.UseFont = True
		lblName.Appearance.Options.UseTextOptions = True
		lblName.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblName.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblName.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblName.Image = Nothing
		lblName.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblName.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblName.Location = New System.Drawing.Point(16, 81)
		lblName.Name = "lblName"
		lblName.Size = New System.Drawing.Size(112, 21)
		lblName.TabIndex = 7
		lblName.Text = "Name"
		lblName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' lblLastUpdatedDate
		' 
		lblLastUpdatedDate.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F)
		lblLastUpdatedDate.Appearance.ForeColor = System.Drawing.Color.FromArgb(CByte(0), CByte(0), CByte(192))
		lblLastUpdatedDate.Appearance.Options.UseFont = True
		lblLastUpdatedDate.Appearance.Options.UseForeColor = True
		lblLastUpdatedDate.Appearance.Options.UseTextOptions = True
		lblLastUpdatedDate.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		lblLastUpdatedDate.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblLastUpdatedDate.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblLastUpdatedDate.Image = Nothing
		lblLastUpdatedDate.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblLastUpdatedDate.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblLastUpdatedDate.ImeMode = System.Windows.Forms.ImeMode.NoControl
		lblLastUpdatedDate.Location = New System.Drawing.Point(232, 9)
		lblLastUpdatedDate.Name = "lblLastUpdatedDate"
		lblLastUpdatedDate.Size = New System.Drawing.Size(184, 25)
		lblLastUpdatedDate.TabIndex = 5
		lblLastUpdatedDate.Tag = "DATE_AndTime"
		lblLastUpdatedDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblLastUpdatedDate.Visible = False
		' 
		' lblLastUpdated
		' 
		lblLastUpdated.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F)
		lblLastUpdated.Appearance.Options.UseFont = True
		lblLastUpdated.Appearance.Options.UseTextOptions = True
		lblLastUpdated.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblLastUpdated.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblLastUpdated.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblLastUpdated.Image = Nothing
		lblLastUpdated.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblLastUpdated.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblLastUpdated.ImeMode = System.Windows.Forms.ImeMode.NoControl
		lblLastUpdated.Location = New System.Drawing.Point(112, 9)
		lblLastUpdated.Name = "lblLastUpdated"
		lblLastUpdated.Size = New System.Drawing.Size(112, 25)
		lblLastUpdated.TabIndex = 4
		lblLastUpdated.Text = "Last Updated"
		lblLastUpdated.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		lblLastUpdated.Visible = False
		' 
		' ImgLstMember
		' 
		ImgLstMember.ImageStream = CType(resources.GetObject("ImgLstMember.ImageStream"), System.Windows.Forms.ImageListStreamer)
		ImgLstMember.TransparentColor = System.Drawing.Color.Transparent
		ImgLstMember.Images.SetKeyName(0, "")
		ImgLstMember.Images.SetKeyName(1, "")
		ImgLstMember.Images.SetKeyName(2, "")
		' 
		' Panel1
		' 
		Panel1.Controls.Add(btnClear)
		Panel1.Controls.Add(btnSave)
		Panel1.Controls.Add(btnExit)
		Panel1.Controls.Add(lblLastUpdated)
		Panel1.Controls.Add(lblLastUpdatedDate)
		Panel1.Controls.Add(chkActive)
		Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
		Panel1.Location = New System.Drawing.Point(0, 601)
		Panel1.Name = "Panel1"
		Panel1.Size = New System.Drawing.Size(831, 43)
		Panel1.TabIndex = 47
		' 
		' btnClear
		' 
		btnClear.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
		btnClear.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		btnClear.Appearance.Options.UseFont = True
		btnClear.Appearance.Options.UseTextOptions = True
		btnClear.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
		btnClear.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		btnClear.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		btnClear.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		btnClear.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
		btnClear.Location = New System.Drawing.Point(670, 9)
		btnClear.Name = "btnClear"
		btnClear.Size = New System.Drawing.Size(72, 25)
		btnClear.TabIndex = 1
		btnClear.Text = "&Clear"
		btnClear.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		btnClear.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		' 
		' tlMemberOf
		' 
		tlMemberOf.Location = New System.Drawing.Point(448, 287)
		tlMemberOf.Name = "tlMemberOf"
		tlMemberOf.OptionsCustomization.AllowSort = False
		tlMemberOf.OptionsView.ShowColumns = False
		tlMemberOf.Size = New System.Drawing.Size(200, 81)
		tlMemberOf.TabIndex = 53
		UISettings1.CustomForeColour = Color.Empty
		UISettings1.EnableHotTrack = False
		UISettings1.FocusedBackColour = Color.Empty
		UISettings1.FocusedForeColour = Color.Empty
		UISettings1.Font = Nothing
		UISettings1.ForeColour = Color.Empty
		UISettings1.HotTrackForeColour = Color.Empty
		UISettings1.MenuWidth = CType(0, Long)
		UISettings1.NoPermissionsForeColour = Color.Empty
		UISettings1.ProfileType = Nothing
		UISettings1.RowHeight = CType(0, Long)
		UISettings1.ShowIcons = False
		UISettings1.TreeLevelWidth = 0
		tlMemberOf.UISettings = UISettings1
		' 
		' lblMemberOf
		' 
		lblMemberOf.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblMemberOf.Appearance.Options.UseFont = True
		lblMemberOf.Appearance.Options.UseTextOptions = True
		lblMemberOf.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblMemberOf.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblMemberOf.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblMemberOf.Image = Nothing
		lblMemberOf.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblMemberOf.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblMemberOf.Location = New System.Drawing.Point(360, 283)
		lblMemberOf.Name = "lblMemberOf"
		lblMemberOf.Size = New System.Drawing.Size(80, 26)
		lblMemberOf.TabIndex = 52
		lblMemberOf.Text = "Member Of"
		lblMemberOf.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' btnRemove
		' 
		btnRemove.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		btnRemove.Appearance.Options.UseFont = True
		btnRemove.Appearance.Options.UseTextOptions = True
		btnRemove.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
		btnRemove.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		btnRemove.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		btnRemove.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		btnRemove.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
		btnRemove.Location = New System.Drawing.Point(528, 371)
		btnRemove.Name = "btnRemove"
		btnRemove.Size = New System.Drawing.Size(72, 25)
		btnRemove.TabIndex = 55
		btnRemove.Text = "&Remove"
		btnRemove.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		btnRemove.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		' 
		' btnAdd
		' 
		btnAdd.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		btnAdd.Appearance.Options.UseFont = True
		btnAdd.Appearance.Options.UseTextOptions = True
		btnAdd.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
		btnAdd.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		btnAdd.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		btnAdd.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		btnAdd.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
		btnAdd.Location = New System.Drawing.Point(448, 371)
		btnAdd.Name = "btnAdd"
		btnAdd.Size = New System.Drawing.Size(72, 25)
		btnAdd.TabIndex = 54
		btnAdd.Text = "&Add..."
		btnAdd.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		btnAdd.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		' 
		' lblDefaultBranch
		' 
		lblDefaultBranch.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblDefaultBranch.Appearance.Options.UseFont = True
		lblDefaultBranch.Appearance.Options.UseTextOptions = True
		lblDefaultBranch.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblDefaultBranch.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblDefaultBranch.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblDefaultBranch.Image = Nothing
		lblDefaultBranch.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblDefaultBranch.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblDefaultBranch.Location = New System.Drawing.Point(16, 308)
		lblDefaultBranch.Name = "lblDefaultBranch"
		lblDefaultBranch.Size = New System.Drawing.Size(112, 22)
		lblDefaultBranch.TabIndex = 20
		lblDefaultBranch.Text = "Default Branch"
		lblDefaultBranch.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' btnBrowseDefaultBranch
		' 
		btnBrowseDefaultBranch.Appearance.Options.UseTextOptions = True
		btnBrowseDefaultBranch.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
		btnBrowseDefaultBranch.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		btnBrowseDefaultBranch.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		btnBrowseDefaultBranch.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		btnBrowseDefaultBranch.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
		btnBrowseDefaultBranch.Location = New System.Drawing.Point(323, 308)
		btnBrowseDefaultBranch.Name = "btnBrowseDefaultBranch"
		btnBrowseDefaultBranch.Size = New System.Drawing.Size(24, 22)
		btnBrowseDefaultBranch.TabIndex = 22
		btnBrowseDefaultBranch.Text = "..."
		btnBrowseDefaultBranch.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		btnBrowseDefaultBranch.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		' 
		' txtDefaultBranch
		' 
		txtDefaultBranch.AlwaysExactMatch = False
		txtDefaultBranch.BrowseButton = btnBrowseDefaultBranch
		txtDefaultBranch.BrowseButtonExist = True
		txtDefaultBranch.Code = ""
		txtDefaultBranch.Description = ""
		txtDefaultBranch.DetailsObject = Nothing
		txtDefaultBranch.DisableMoveToNextField = False
		txtDefaultBranch.DoNotBrowseEmpty = False
		txtDefaultBranch.EditValue = ""
		txtDefaultBranch.HideSelection = True
		txtDefaultBranch.ID = CType(0, Long)
		txtDefaultBranch.ImageBrowseButton = Nothing
		txtDefaultBranch.Location = New System.Drawing.Point(136, 308)
		txtDefaultBranch.MaxLength = 0
		txtDefaultBranch.MenuName = "mnubranch_listbox"
		txtDefaultBranch.MinLength = 0
		txtDefaultBranch.Mode = LANTAVIA_DX_Controls.DisplayMode.TextEntryOnly
		txtDefaultBranch.Name = "txtDefaultBranch"
		txtDefaultBranch.NumericValue = 0R
		txtDefaultBranch.ParamName = ""
		txtDefaultBranch.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtDefaultBranch.Properties.Appearance.Options.UseTextOptions = True
		txtDefaultBranch.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtDefaultBranch.Required = False
		txtDefaultBranch.SearchField1Value = ""
		txtDefaultBranch.SearchField2Value = ""
		txtDefaultBranch.ShortcutsEnabled = True
		txtDefaultBranch.ShowButtonTooltip = False
		txtDefaultBranch.Size = New System.Drawing.Size(183, 20)
		txtDefaultBranch.SuppressLookup = False
		txtDefaultBranch.TabIndex = 21
		txtDefaultBranch.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' lblDefaultWarehouse
		' 
		lblDefaultWarehouse.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblDefaultWarehouse.Appearance.Options.UseFont = True
		lblDefaultWarehouse.Appearance.Options.UseTextOptions = True
		lblDefaultWarehouse.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblDefaultWarehouse.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblDefaultWarehouse.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblDefaultWarehouse.Image = Nothing
		lblDefaultWarehouse.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblDefaultWarehouse.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblDefaultWarehouse.Location = New System.Drawing.Point(16, 333)
		lblDefaultWarehouse.Name = "lblDefaultWarehouse"
		lblDefaultWarehouse.Size = New System.Drawing.Size(112, 21)
		lblDefaultWarehouse.TabIndex = 23
		lblDefaultWarehouse.Text = "Default Warehouse"
		lblDefaultWarehouse.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' btnBrowseDefaultWarehouse
		' 
		btnBrowseDefaultWarehouse.Appearance.Options.UseTextOptions = True
		btnBrowseDefaultWarehouse.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
		btnBrowseDefaultWarehouse.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		btnBrowseDefaultWarehouse.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		btnBrowseDefaultWarehouse.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		btnBrowseDefaultWarehouse.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
		btnBrowseDefaultWarehouse.Location = New System.Drawing.Point(323, 333)
		btnBrowseDefaultWarehouse.Name = "btnBrowseDefaultWarehouse"
		btnBrowseDefaultWarehouse.Size = New System.Drawing.Size(24, 21)
		btnBrowseDefaultWarehouse.TabIndex = 25
		btnBrowseDefaultWarehouse.Text = "..."
		btnBrowseDefaultWarehouse.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		btnBrowseDefaultWarehouse.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		' 
		' txtDefaultWarehouse
		' 
		txtDefaultWarehouse.AlwaysExactMatch = False
		txtDefaultWarehouse.BrowseButton = btnBrowseDefaultWarehouse
		txtDefaultWarehouse.BrowseButtonExist = True
		txtDefaultWarehouse.Code = ""
		txtDefaultWarehouse.Description = ""
		txtDefaultWarehouse.DetailsObject = Nothing
		txtDefaultWarehouse.DisableMoveToNextField = False
		txtDefaultWarehouse.DoNotBrowseEmpty = False
		txtDefaultWarehouse.EditValue = ""
		txtDefaultWarehouse.HideSelection = True
		txtDefaultWarehouse.ID = CType(0, Long)
		txtDefaultWarehouse.ImageBrowseButton = Nothing
		txtDefaultWarehouse.Location = New System.Drawing.Point(136, 333)
		txtDefaultWarehouse.MaxLength = 0
		txtDefaultWarehouse.MenuName = "mnuwarehouse_listbox"
		txtDefaultWarehouse.MinLength = 0
		txtDefaultWarehouse.Mode = LANTAVIA_DX_Controls.DisplayMode.TextEntryOnly
		txtDefaultWarehouse.Name = "txtDefaultWarehouse"
		txtDefaultWarehouse.NumericValue = 0R
		txtDefaultWarehouse.ParamName = ""
		txtDefaultWarehouse.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtDefaultWarehouse.Properties.Appearance.Options.UseTextOptions = True
		txtDefaultWarehouse.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtDefaultWarehouse.Required = False
		txtDefaultWarehouse.SearchField1Value = ""
		txtDefaultWarehouse.SearchField2Value = ""
		txtDefaultWarehouse.ShortcutsEnabled = True
		txtDefaultWarehouse.ShowButtonTooltip = False
		txtDefaultWarehouse.Size = New System.Drawing.Size(183, 20)
		txtDefaultWarehouse.SuppressLookup = False
		txtDefaultWarehouse.TabIndex = 24
		txtDefaultWarehouse.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' lblDefaultDepot
		' 
		lblDefaultDepot.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblDefaultDepot.Appearance.Options.UseFont = True
		lblDefaultDepot.Appearance.Options.UseTextOptions = True
		lblDefaultDepot.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblDefaultDepot.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblDefaultDepot.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblDefaultDepot.Image = Nothing
		lblDefaultDepot.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblDefaultDepot.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblDefaultDepot.Location = New System.Drawing.Point(16, 383)
		lblDefaultDepot.Name = "lblDefaultDepot"
		lblDefaultDepot.Size = New System.Drawing.Size(112, 22)
		lblDefaultDepot.TabIndex = 26
		lblDefaultDepot.Text = "Default Depot"
		lblDefaultDepot.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' btnBrowseDefaultDepot
		' 
		btnBrowseDefaultDepot.Appearance.Options.UseTextOptions = True
		btnBrowseDefaultDepot.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
		btnBrowseDefaultDepot.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		btnBrowseDefaultDepot.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		btnBrowseDefaultDepot.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		btnBrowseDefaultDepot.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
		btnBrowseDefaultDepot.Location = New System.Drawing.Point(323, 383)
		btnBrowseDefaultDepot.Name = "btnBrowseDefaultDepot"
		btnBrowseDefaultDepot.Size = New System.Drawing.Size(24, 22)
		btnBrowseDefaultDepot.TabIndex = 28
		btnBrowseDefaultDepot.Text = "..."
		btnBrowseDefaultDepot.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		btnBrowseDefaultDepot.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		' 
		' txtDefaultDepot
		' 
		txtDefaultDepot.AlwaysExactMatch = False
		txtDefaultDepot.BrowseButton = btnBrowseDefaultDepot
		txtDefaultDepot.BrowseButtonExist = True
		txtDefaultDepot.Code = ""
		txtDefaultDepot.Description = ""
		txtDefaultDepot.DetailsObject = Nothing
		txtDefaultDepot.DisableMoveToNextField = False
		txtDefaultDepot.DoNotBrowseEmpty = False
		txtDefaultDepot.EditValue = ""
		txtDefaultDepot.HideSelection = True
		txtDefaultDepot.ID = CType(0, Long)
		txtDefaultDepot.ImageBrowseButton = Nothing
		txtDefaultDepot.Location = New System.Drawing.Point(136, 383)
		txtDefaultDepot.MaxLength = 0
		txtDefaultDepot.MenuName = "mnudepot_listbox"
		txtDefaultDepot.MinLength = 0
		txtDefaultDepot.Mode = LANTAVIA_DX_Controls.DisplayMode.TextEntryOnly
		txtDefaultDepot.Name = "txtDefaultDepot"
		txtDefaultDepot.NumericValue = 0R
		txtDefaultDepot.ParamName = ""
		txtDefaultDepot.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtDefaultDepot.Properties.Appearance.Options.UseTextOptions = True
		txtDefaultDepot.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtDefaultDepot.Required = False
		txtDefaultDepot.SearchField1Value = ""
		txtDefaultDepot.SearchField2Value = ""
		txtDefaultDepot.ShortcutsEnabled = True
		txtDefaultDepot.ShowButtonTooltip = False
		txtDefaultDepot.Size = New System.Drawing.Size(183, 20)
		txtDefaultDepot.SuppressLookup = False
		txtDefaultDepot.TabIndex = 27
		txtDefaultDepot.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' txtAuthorisationLevel
		' 
		txtAuthorisationLevel.AlwaysExactMatch = False
		txtAuthorisationLevel.BrowseButton = btnBrowseAuthorisationLevel
		txtAuthorisationLevel.BrowseButtonExist = True
		txtAuthorisationLevel.Code = ""
		txtAuthorisationLevel.Description = ""
		txtAuthorisationLevel.DetailsObject = Nothing
		txtAuthorisationLevel.DisableMoveToNextField = False
		txtAuthorisationLevel.DoNotBrowseEmpty = False
		txtAuthorisationLevel.EditValue = ""
		txtAuthorisationLevel.HideSelection = True
		txtAuthorisationLevel.ID = CType(0, Long)
		txtAuthorisationLevel.ImageBrowseButton = Nothing
		txtAuthorisationLevel.Location = New System.Drawing.Point(136, 410)
		txtAuthorisationLevel.MaxLength = 0
		txtAuthorisationLevel.MenuName = ""
		txtAuthorisationLevel.MinLength = 0
		txtAuthorisationLevel.Mode = LANTAVIA_DX_Controls.DisplayMode.TextEntryOnly
		txtAuthorisationLevel.Name = "txtAuthorisationLevel"
		txtAuthorisationLevel.NumericValue = 0R
		txtAuthorisationLevel.ParamName = "PURCHASE_ORDER_AUTH_LEVEL"
		txtAuthorisationLevel.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtAuthorisationLevel.Properties.Appearance.Options.UseTextOptions = True
		txtAuthorisationLevel.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtAuthorisationLevel.Required = False
		txtAuthorisationLevel.SearchField1Value = ""
		txtAuthorisationLevel.SearchField2Value = ""
		txtAuthorisationLevel.ShortcutsEnabled = True
		txtAuthorisationLevel.ShowButtonTooltip = False
		txtAuthorisationLevel.Size = New System.Drawing.Size(183, 20)
		txtAuthorisationLevel.SuppressLookup = False
		txtAuthorisationLevel.TabIndex = 30
		txtAuthorisationLevel.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		txtAuthorisationLevel.Visible = False
		' 
		' btnBrowseAuthorisationLevel
		' 
		btnBrowseAuthorisationLevel.Appearance.Options.UseTextOptions = True
		btnBrowseAuthorisationLevel.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
		btnBrowseAuthorisationLevel.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		btnBrowseAuthorisationLevel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		btnBrowseAuthorisationLevel.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		btnBrowseAuthorisationLevel.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
		btnBrowseAuthorisationLevel.Location = New System.Drawing.Point(323, 410)
		btnBrowseAuthorisationLevel.Name = "btnBrowseAuthorisationLevel"
		btnBrowseAuthorisationLevel.Size = New System.Drawing.Size(24, 22)
		btnBrowseAuthorisationLevel.TabIndex = 31
		btnBrowseAuthorisationLevel.Text = "..."
		btnBrowseAuthorisationLevel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		btnBrowseAuthorisationLevel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		btnBrowseAuthorisationLevel.Visible = False
		' 
		' lblAuthorisationLevel
		' 
		lblAuthorisationLevel.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblAuthorisationLevel.Appearance.Options.UseFont = True
		lblAuthorisationLevel.Appearance.Options.UseTextOptions = True
		lblAuthorisationLevel.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblAuthorisationLevel.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblAuthorisationLevel.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblAuthorisationLevel.Image = Nothing
		lblAuthorisationLevel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblAuthorisationLevel.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblAuthorisationLevel.Location = New System.Drawing.Point(16, 410)
		lblAuthorisationLevel.Name = "lblAuthorisationLevel"
		lblAuthorisationLevel.Size = New System.Drawing.Size(112, 22)
		lblAuthorisationLevel.TabIndex = 29
		lblAuthorisationLevel.Text = "Authorisation Level"
		lblAuthorisationLevel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		lblAuthorisationLevel.Visible = False
		' 
		' chkPDAUser
		' 
		chkPDAUser.AutoCheck = True
		chkPDAUser.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
		chkPDAUser.Location = New System.Drawing.Point(31, 436)
		chkPDAUser.Name = "chkPDAUser"
		chkPDAUser.Properties.Appearance.Options.UseTextOptions = True
		chkPDAUser.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		chkPDAUser.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		chkPDAUser.Properties.Caption = "lantaviaMobile User"
		chkPDAUser.Properties.GlyphAlignment = DevExpress.Utils.HorzAlignment.Far
		chkPDAUser.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
		chkPDAUser.Size = New System.Drawing.Size(119, 20)
		chkPDAUser.TabIndex = 32
		chkPDAUser.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		chkPDAUser.UseVisualStyleBackColor = True
		chkPDAUser.Visible = False
		' 
		' lblDefaultLanguage
		' 
		lblDefaultLanguage.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblDefaultLanguage.Appearance.Options.UseFont = True
		lblDefaultLanguage.Appearance.Options.UseTextOptions = True
		lblDefaultLanguage.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblDefaultLanguage.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblDefaultLanguage.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblDefaultLanguage.Image = Nothing
		lblDefaultLanguage.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblDefaultLanguage.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblDefaultLanguage.Location = New System.Drawing.Point(16, 488)
		lblDefaultLanguage.Name = "lblDefaultLanguage"
		lblDefaultLanguage.Size = New System.Drawing.Size(112, 21)
		lblDefaultLanguage.TabIndex = 36
		lblDefaultLanguage.Text = "Default Language"
		lblDefaultLanguage.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		lblDefaultLanguage.Visible = False
		' 
		' cmbLanguage
		' 
		cmbLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		cmbLanguage.Location = New System.Drawing.Point(136, 488)
		cmbLanguage.MaxDropDownItems = 7
		cmbLanguage.MaxLength = 0
		cmbLanguage.Name = "cmbLanguage"
		cmbLanguage.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
		cmbLanguage.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
		cmbLanguage.SelectedValue = Nothing
		cmbLanguage.Size = New System.Drawing.Size(211, 20)
		cmbLanguage.TabIndex = 37
		cmbLanguage.TabStop = False
		cmbLanguage.Visible = False
		' 
		' txtSecurityLevel
		' 
		txtSecurityLevel.AlwaysExactMatch = False
		txtSecurityLevel.BrowseButton = btnBrowseSecurityLevel
		txtSecurityLevel.BrowseButtonExist = True
		txtSecurityLevel.Code = ""
		txtSecurityLevel.Description = ""
		txtSecurityLevel.DetailsObject = Nothing
		txtSecurityLevel.DisableMoveToNextField = False
		txtSecurityLevel.DoNotBrowseEmpty = False
		txtSecurityLevel.EditValue = ""
		txtSecurityLevel.HideSelection = True
		txtSecurityLevel.ID = CType(0, Long)
		txtSecurityLevel.ImageBrowseButton = Nothing
		txtSecurityLevel.Location = New System.Drawing.Point(136, 462)
		txtSecurityLevel.MaxLength = 0
		txtSecurityLevel.MenuName = ""
		txtSecurityLevel.MinLength = 0
		txtSecurityLevel.Mode = LANTAVIA_DX_Controls.DisplayMode.TextEntryOnly
		txtSecurityLevel.Name = "txtSecurityLevel"
		txtSecurityLevel.NumericValue = 0R
		txtSecurityLevel.ParamName = "SECURITY_LEVEL"
		txtSecurityLevel.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtSecurityLevel.Properties.Appearance.Options.UseTextOptions = True
		txtSecurityLevel.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtSecurityLevel.Required = False
		txtSecurityLevel.SearchField1Value = ""
		txtSecurityLevel.SearchField2Value = ""
		txtSecurityLevel.ShortcutsEnabled = True
		txtSecurityLevel.ShowButtonTooltip = False
		txtSecurityLevel.Size = New System.Drawing.Size(183, 20)
		txtSecurityLevel.SuppressLookup = False
		txtSecurityLevel.TabIndex = 34
		txtSecurityLevel.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		txtSecurityLevel.Visible = False
		' 
		' btnBrowseSecurityLevel
		' 
		btnBrowseSecurityLevel.Appearance.Options.UseTextOptions = True
		btnBrowseSecurityLevel.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
		btnBrowseSecurityLevel.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		btnBrowseSecurityLevel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		btnBrowseSecurityLevel.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		btnBrowseSecurityLevel.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
		btnBrowseSecurityLevel.Location = New System.Drawing.Point(323, 462)
		btnBrowseSecurityLevel.Name = "btnBrowseSecurityLevel"
		btnBrowseSecurityLevel.Size = New System.Drawing.Size(24, 22)
		btnBrowseSecurityLevel.TabIndex = 35
		btnBrowseSecurityLevel.Text = "..."
		btnBrowseSecurityLevel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		btnBrowseSecurityLevel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		btnBrowseSecurityLevel.Visible = False
		' 
		' lblSecurityLevel
		' 
		lblSecurityLevel.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblSecurityLevel.Appearance.Options.UseFont = True
		lblSecurityLevel.Appearance.Options.UseTextOptions = True
		lblSecurityLevel.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblSecurityLevel.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblSecurityLevel.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblSecurityLevel.Image = Nothing
		lblSecurityLevel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblSecurityLevel.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblSecurityLevel.Location = New System.Drawing.Point(16, 462)
		lblSecurityLevel.Name = "lblSecurityLevel"
		lblSecurityLevel.Size = New System.Drawing.Size(112, 22)
		lblSecurityLevel.TabIndex = 33
		lblSecurityLevel.Text = "Security Level"
		lblSecurityLevel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		lblSecurityLevel.Visible = False
		' 
		' lblDefaultWorkCentre
		' 
		lblDefaultWorkCentre.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
		lblDefaultWorkCentre.Appearance.Options.UseFont = True
		lblDefaultWorkCentre.Appearance.Options.UseTextOptions = True
		lblDefaultWorkCentre.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		lblDefaultWorkCentre.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		lblDefaultWorkCentre.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
		lblDefaultWorkCentre.Image = Nothing
		lblDefaultWorkCentre.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		lblDefaultWorkCentre.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		lblDefaultWorkCentre.Location = New System.Drawing.Point(16, 358)
		lblDefaultWorkCentre.Name = "lblDefaultWorkCentre"
		lblDefaultWorkCentre.Size = New System.Drawing.Size(112, 21)
		lblDefaultWorkCentre.TabIndex = 56
		lblDefaultWorkCentre.Text = "Default Work Centre"
		lblDefaultWorkCentre.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		' 
		' btnBrowseDefaultWorkCentre
		' 
		btnBrowseDefaultWorkCentre.Appearance.Options.UseTextOptions = True
		btnBrowseDefaultWorkCentre.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
		btnBrowseDefaultWorkCentre.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		btnBrowseDefaultWorkCentre.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		btnBrowseDefaultWorkCentre.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		btnBrowseDefaultWorkCentre.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
		btnBrowseDefaultWorkCentre.Location = New System.Drawing.Point(323, 358)
		btnBrowseDefaultWorkCentre.Name = "btnBrowseDefaultWorkCentre"
		btnBrowseDefaultWorkCentre.Size = New System.Drawing.Size(24, 21)
		btnBrowseDefaultWorkCentre.TabIndex = 27
		btnBrowseDefaultWorkCentre.Text = "..."
		btnBrowseDefaultWorkCentre.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		btnBrowseDefaultWorkCentre.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		' 
		' txtDefaultWorkCentre
		' 
		txtDefaultWorkCentre.AlwaysExactMatch = False
		txtDefaultWorkCentre.BrowseButton = btnBrowseDefaultWorkCentre
		txtDefaultWorkCentre.BrowseButtonExist = True
		txtDefaultWorkCentre.Code = ""
		txtDefaultWorkCentre.Description = ""
		txtDefaultWorkCentre.DetailsObject = Nothing
		txtDefaultWorkCentre.DisableMoveToNextField = False
		txtDefaultWorkCentre.DoNotBrowseEmpty = False
		txtDefaultWorkCentre.EditValue = ""
		txtDefaultWorkCentre.HideSelection = True
		txtDefaultWorkCentre.ID = CType(0, Long)
		txtDefaultWorkCentre.ImageBrowseButton = Nothing
		txtDefaultWorkCentre.Location = New System.Drawing.Point(136, 358)
		txtDefaultWorkCentre.MaxLength = 0
		txtDefaultWorkCentre.MenuName = "mnuworkcentre_listbox"
		txtDefaultWorkCentre.MinLength = 0
		txtDefaultWorkCentre.Mode = LANTAVIA_DX_Controls.DisplayMode.TextEntryOnly
		txtDefaultWorkCentre.Name = "txtDefaultWorkCentre"
		txtDefaultWorkCentre.NumericValue = 0R
		txtDefaultWorkCentre.ParamName = ""
		txtDefaultWorkCentre.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtDefaultWorkCentre.Properties.Appearance.Options.UseTextOptions = True
		txtDefaultWorkCentre.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtDefaultWorkCentre.Required = False
		txtDefaultWorkCentre.SearchField1Value = ""
		txtDefaultWorkCentre.SearchField2Value = ""
		txtDefaultWorkCentre.ShortcutsEnabled = True
		txtDefaultWorkCentre.ShowButtonTooltip = False
		txtDefaultWorkCentre.Size = New System.Drawing.Size(183, 20)
		txtDefaultWorkCentre.SuppressLookup = False
		txtDefaultWorkCentre.TabIndex = 26
		txtDefaultWorkCentre.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' btnBrowseDriver
		' 
		btnBrowseDriver.Appearance.Options.UseTextOptions = True
		btnBrowseDriver.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
		btnBrowseDriver.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		btnBrowseDriver.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		btnBrowseDriver.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
		btnBrowseDriver.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
		btnBrowseDriver.Location = New System.Drawing.Point(635, 430)
		btnBrowseDriver.Name = "btnBrowseDriver"
		btnBrowseDriver.Size = New System.Drawing.Size(24, 21)
		btnBrowseDriver.TabIndex = 59
		btnBrowseDriver.Text = "..."
		btnBrowseDriver.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		btnBrowseDriver.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		' 
		' txtDriver
		' 
		txtDriver.AlwaysExactMatch = False
		txtDriver.BrowseButton = btnBrowseDriver
		txtDriver.BrowseButtonExist = True
		txtDriver.Code = ""
		txtDriver.Description = ""
		txtDriver.DetailsObject = Nothing
		txtDriver.DisableMoveToNextField = False
		txtDriver.DoNotBrowseEmpty = False
		txtDriver.EditValue = ""
		txtDriver.HideSelection = True
		txtDriver.ID = CType(0, Long)
		txtDriver.ImageBrowseButton = Nothing
		txtDriver.Location = New System.Drawing.Point(448, 430)
		txtDriver.MaxLength = 0
		txtDriver.MenuName = "mnudriver_listbox"
		txtDriver.MinLength = 0
		txtDriver.Mode = LANTAVIA_DX_Controls.DisplayMode.ListBoxSelectionOnly
		txtDriver.Name = "txtDriver"
		txtDriver.NumericValue = 0R
		txtDriver.ParamName = ""
		txtDriver.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
		txtDriver.Properties.Appearance.Options.UseTextOptions = True
		txtDriver.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		txtDriver.Required = False
		txtDriver.SearchField1Value = ""
		txtDriver.SearchField2Value = ""
		txtDriver.ShortcutsEnabled = True
		txtDriver.ShowButtonTooltip = False
		txtDriver.Size = New System.Drawing.Size(183, 20)
		txtDriver.SuppressLookup = False
		txtDriver.TabIndex = 58
		txtDriver.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		' 
		' chkDriver
		' 
		chkDriver.AutoCheck = True
		chkDriver.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
		chkDriver.Location = New System.Drawing.Point(448, 410)
		chkDriver.Name = "chkDriver"
		chkDriver.Properties.Appearance.Options.UseTextOptions = True
		chkDriver.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		chkDriver.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		chkDriver.Properties.Caption = "Linked To Driver"
		chkDriver.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
		chkDriver.Size = New System.Drawing.Size(105, 20)
		chkDriver.TabIndex = 60
		chkDriver.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		chkDriver.UseVisualStyleBackColor = True
		' 
		' chkSuperUser
		' 
		chkSuperUser.AutoCheck = True
		chkSuperUser.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
		chkSuperUser.Location = New System.Drawing.Point(200, 436)
		chkSuperUser.Name = "chkSuperUser"
		chkSuperUser.Properties.Appearance.Options.UseTextOptions = True
		chkSuperUser.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
		chkSuperUser.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		chkSuperUser.Properties.Caption = "Super User"
		chkSuperUser.Properties.GlyphAlignment = DevExpress.Utils.HorzAlignment.Far
		chkSuperUser.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
		chkSuperUser.Size = New System.Drawing.Size(119, 20)
		chkSuperUser.TabIndex = 61
		chkSuperUser.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		chkSuperUser.UseVisualStyleBackColor = True
		chkSuperUser.Visible = False
		' 
		' chkRestrictWarehouses
		' 
		chkRestrictWarehouses.AutoCheck = True
		chkRestrictWarehouses.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
		chkRestrictWarehouses.Location = New System.Drawing.Point(448, 462)
		chkRestrictWarehouses.Name = "chkRestrictWarehouses"
		chkRestrictWarehouses.Properties.Appearance.Options.UseTextOptions = True
		chkRestrictWarehouses.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
		chkRestrictWarehouses.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
		chkRestrictWarehouses.Properties.Caption = "Restrict Warehouses"
		chkRestrictWarehouses.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
		chkRestrictWarehouses.Size = New System.Drawing.Size(183, 20)
		chkRestrictWarehouses.TabIndex = 60
		chkRestrictWarehouses.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		chkRestrictWarehouses.UseVisualStyleBackColor = True
		chkRestrictWarehouses.Visible = False
		' 
		' grdWarehouses
		' 
		grdWarehouses.AllowSorting = False
		grdWarehouses.ColourCache = CType(resources.GetObject("grdWarehouses.ColourCache"), Dictionary(Of String, Color))
		grdWarehouses.FieldCalculationObject = Nothing
		grdWarehouses.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
		grdWarehouses.GridColumnInfo = Nothing
		grdWarehouses.HeaderForeColor = SystemColors.ControlText
		grdWarehouses.Location = New System.Drawing.Point(448, 488)
		grdWarehouses.MainView = gdvWarehouses
		grdWarehouses.Name = "grdWarehouses"
		grdWarehouses.NextControl = Nothing
		grdWarehouses.PreviousControl = Nothing
		grdWarehouses.QueryObject = Nothing
		grdWarehouses.ReadOnly = False
		grdWarehouses.ShowTopRow = CType(0, Long)
		grdWarehouses.Size = New System.Drawing.Size(294, 107)
		grdWarehouses.TabIndex = 62
		grdWarehouses.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {gdvWarehouses})
		grdWarehouses.Visible = False
		' 
		' gdvWarehouses
		' 
		gdvWarehouses.AllowDetailRowResizing = True
		gdvWarehouses.DontAutoResizeGridConfig = False
		gdvWarehouses.GridControl = grdWarehouses
		gdvWarehouses.GridInit = Nothing
		gdvWarehouses.Name = "gdvWarehouses"
		gdvWarehouses.OptionsBehavior.FocusLeaveOnTab = True
		gdvWarehouses.OptionsCustomization.AllowFilter = False
		gdvWarehouses.OptionsCustomization.AllowGroup = False
		gdvWarehouses.OptionsCustomization.AllowQuickHideColumns = False
		gdvWarehouses.OptionsCustomization.AllowSort = False
		gdvWarehouses.OptionsNavigation.EnterMoveNextColumn = True
		gdvWarehouses.OptionsNavigation.UseTabKey = False
		gdvWarehouses.OptionsView.ShowGroupPanel = False
		gdvWarehouses.OptionsView.ShowIndicator = False
		gdvWarehouses.ShowBackColourOnSelectedRows = False
		' 
		' frmUser
		' 
		Appearance.Options.UseFont = True
		AutoScaleBaseSize = New System.Drawing.Size(5, 14)
		ClientSize = New System.Drawing.Size(831, 644)
		Controls.Add(grdWarehouses)
		Controls.Add(chkSuperUser)
		Controls.Add(chkRestrictWarehouses)
		Controls.Add(chkDriver)
		Controls.Add(btnBrowseDriver)
		Controls.Add(txtDriver)
		Controls.Add(lblDefaultWorkCentre)
		Controls.Add(btnBrowseDefaultWorkCentre)
		Controls.Add(txtDefaultWorkCentre)
		Controls.Add(chkPDAUser)
		Controls.Add(cmbLanguage)
		Controls.Add(lblDefaultDepot)
		Controls.Add(btnBrowseDefaultDepot)
		Controls.Add(txtDefaultDepot)
		Controls.Add(lblDefaultWarehouse)
		Controls.Add(btnBrowseDefaultWarehouse)
		Controls.Add(txtDefaultWarehouse)
		Controls.Add(lblDefaultBranch)
		Controls.Add(btnBrowseDefaultBranch)
		Controls.Add(txtDefaultBranch)
		Controls.Add(Panel1)
		Controls.Add(txtPassword)
		Controls.Add(txtUsername)
		Controls.Add(lblNotes)
		Controls.Add(lblWebsite)
		Controls.Add(lblEmail)
		Controls.Add(lblFax)
		Controls.Add(lblMobilePhone)
		Controls.Add(lblTelephone2)
		Controls.Add(lblTelephone1)
		Controls.Add(lblDefaultLanguage)
		Controls.Add(lblSecurityLevel)
		Controls.Add(lblAuthorisationLevel)
		Controls.Add(lblCountry)
		Controls.Add(lblPostcode)
		Controls.Add(lblState)
		Controls.Add(lblCity)
		Controls.Add(lblConfirmPassword)
		Controls.Add(lblAddress)
		Controls.Add(lblPassword)
		Controls.Add(lblUsername)
		Controls.Add(btnBrowseSecurityLevel)
		Controls.Add(btnBrowseAuthorisationLevel)
		Controls.Add(btnBrowseCountry)
		Controls.Add(txtName)
		Controls.Add(lblName)
		Controls.Add(lblMemberOf)
		Controls.Add(tlMemberOf)
		Controls.Add(btnBrowseCode)
		Controls.Add(txtNotes)
		Controls.Add(btnRemove)
		Controls.Add(btnAdd)
		Controls.Add(txtWebsite)
		Controls.Add(txtEmail)
		Controls.Add(txtFax)
		Controls.Add(txtMobilePhone)
		Controls.Add(txtSecurityLevel)
		Controls.Add(txtAuthorisationLevel)
		Controls.Add(txtCountry)
		Controls.Add(txtTelephone2)
		Controls.Add(txtTelephone1)
		Controls.Add(txtPostCode)
		Controls.Add(txtState)
		Controls.Add(txtCity)
		Controls.Add(txtAddress)
		Controls.Add(txtConfPassword)
		Name = "frmUser"
		Text = "User - Entry"
		Theme = LANTAVIA_DX_Controls.enumTheme.Default
		WindowState = System.Windows.Forms.FormWindowState.Maximized
		CType(txtNotes.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtWebsite.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtEmail.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtFax.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtMobilePhone.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtCountry.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtTelephone2.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtTelephone1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtPostCode.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtState.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtCity.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtAddress.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtConfPassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtPassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtUsername.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(chkActive.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Panel1, System.ComponentModel.ISupportInitialize).EndInit()
		Panel1.ResumeLayout(False)
		CType(tlMemberOf, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtDefaultBranch.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtDefaultWarehouse.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtDefaultDepot.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtAuthorisationLevel.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(chkPDAUser.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(cmbLanguage.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtSecurityLevel.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtDefaultWorkCentre.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(txtDriver.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(chkDriver.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(chkSuperUser.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(chkRestrictWarehouses.Properties, System.ComponentModel.ISupportInitialize).EndInit()
		CType(grdWarehouses, System.ComponentModel.ISupportInitialize).EndInit()
		CType(gdvWarehouses, System.ComponentModel.ISupportInitialize).EndInit()
		ResumeLayout(False)
	End Sub
End Class
