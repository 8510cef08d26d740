Imports Multilingual.MultiLingual
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Core.CommandInterface
Imports LANTAVIA.Core.ComboBox.ComboBoxCaching
Imports LANTAVIA.Enums.Common.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports CommonLibrary.Saving
Imports LANTAVIAGrid.Export
Imports LANTAVIA_DX_TreeList
Imports DevExpress.XtraTreeList.Nodes

Partial Class frmUser
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    Friend WithEvents txtCity As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents txtAddress As LANTAVIA_DX_Controls.LANTAVIA_DX_Memobox
    Friend WithEvents txtConfPassword As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents txtPassword As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents txtUsername As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents lblName As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtName As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents btnBrowseCountry As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents chkActive As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents lblLastUpdatedDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblLastUpdated As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnBrowseCode As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents ImgLstMember As ImageList
    Friend WithEvents Panel1 As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents lblNotes As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblWebsite As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblEmail As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblFax As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblMobilePhone As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblTelephone2 As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblTelephone1 As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblCountry As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblPostcode As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblState As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblCity As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblConfirmPassword As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblAddress As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblPassword As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblUsername As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents tlMemberOf As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList
    Friend WithEvents lblMemberOf As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnRemove As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnAdd As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnClear As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblDefaultBranch As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblDefaultWarehouse As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblDefaultDepot As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnBrowseDefaultBranch As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtDefaultBranch As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseDefaultWarehouse As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtDefaultWarehouse As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseDefaultDepot As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtAuthorisationLevel As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseAuthorisationLevel As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblAuthorisationLevel As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents chkPDAUser As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents lblDefaultLanguage As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents cmbLanguage As LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox
    Friend WithEvents txtSecurityLevel As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseSecurityLevel As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblSecurityLevel As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblDefaultWorkCentre As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnBrowseDefaultWorkCentre As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtDefaultWorkCentre As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseDriver As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtDriver As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents chkDriver As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents chkSuperUser As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents chkRestrictWarehouses As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents grdWarehouses As LANTAVIAGrid.XtraDBGrid
    Friend WithEvents gdvWarehouses As LANTAVIAGrid.XtraDBGridView
    Friend WithEvents txtDefaultDepot As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
End Class
