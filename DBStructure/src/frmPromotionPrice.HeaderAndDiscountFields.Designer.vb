Partial Class frmPromotionPrice
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form
    Implements CentralHandlerLibrary.IDocumentID


    Friend WithEvents lblWarehouse As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtWarehouse As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseWarehouse As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtCustomerGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseCustomerGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtCustomer As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseCustomer As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents rdoCustomerGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents rdoCustomer As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents dtpEndDate As LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit
    Friend WithEvents lblEndDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents dtpEffectiveDate As LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit
    Friend WithEvents lblEffectiveDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblDescription As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtDescription As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents rdoProduct As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents btnBrowseProductGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents rdoProductGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents btnBrowseProduct As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtProductGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents txtProduct As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseSalesUOM As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblSalesUOM As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtSalesUOM As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents txtSalesQty As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents lblSalesQty As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblRepeatsPerSale As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtRepeatLimit As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents rdoDiscount As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents rdoSupplyFree As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents txtFreeQty As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents lblLeastvalue As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents pnlExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents btnClear As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents chkActive As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents lblLastUpdatedDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblLastUpdated As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnSave As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtDiscount As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents rdoSupplyAlt As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents txtSupplyAltPrice As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents btnBrowseSupplyAltUOM As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblSupplyAltUOM As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtSupplyAltUOM As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents txtSupplyAltQty As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents lblSupplyAltQty As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents pnlProductSelection As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents pnlCustomerSelection As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents chkLimitRepeats As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents pnlAltProductSelection As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
End Class
