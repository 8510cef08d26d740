Partial Class frmPromotionPrice
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form
    Implements CentralHandlerLibrary.IDocumentID

    Friend WithEvents rdoSupplyAltProduct As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents rdoSupplyAltProdGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents btnBrowseSupplyAltProdGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtSupplyAltProduct As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnSupplyAltProduct As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtSupplyAltProdGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents chkRestrictWarehouse As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents lblFreeQty As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtEndDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents txtEffectiveDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents pnlCreditorSelection As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents rdoCreditor As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents rdoCreditorGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents btnBrowseCreditorGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtCreditor As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseCreditor As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtCreditorGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents lblDollar As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents chkSupplierInitiated As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents txtCode As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseCode As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblCode As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtSupplier As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseSupplier As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblSupplier As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblCreditClaim As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtCreditClaim As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnViewCreditClaim As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents grpCustExclusions As LANTAVIA_DX_Controls.LANTAVIA_DX_Groupbox
    Friend WithEvents grdCustExclusions As LANTAVIAGrid.XtraDBGrid
    Friend WithEvents gdvCustExclusions As LANTAVIAGrid.XtraDBGridView
    Friend WithEvents grpProducts As LANTAVIA_DX_Controls.LANTAVIA_DX_Groupbox
    Friend WithEvents grdProducts As LANTAVIAGrid.XtraDBGrid
    Friend WithEvents gdvProducts As LANTAVIAGrid.XtraDBGridView
    Friend WithEvents rdoMultiple As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents grpCustomers As LANTAVIA_DX_Controls.LANTAVIA_DX_Groupbox
    Friend WithEvents grdCustomers As LANTAVIAGrid.XtraDBGrid
    Friend WithEvents gdvCustomers As LANTAVIAGrid.XtraDBGridView
    Friend WithEvents rdoMultiCustomer As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents grpAltProducts As LANTAVIA_DX_Controls.LANTAVIA_DX_Groupbox
    Friend WithEvents grdDiscountProducts As LANTAVIAGrid.XtraDBGrid
    Friend WithEvents gdvDiscountProducts As LANTAVIAGrid.XtraDBGridView
    Friend WithEvents rdoMultiSupply As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
End Class
