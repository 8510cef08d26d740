Partial Class frmPricing
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    Friend WithEvents btnBrowsePricingCode As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents dtpEffectiveDate As LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit
    Friend WithEvents txtPricingTable_3 As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents txtPricingTable_4 As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents txtPricingTable_5 As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents txtPricingTable_2 As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents txtPricingTable_1 As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents lblPricingTable_4 As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblPricingTable_3 As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblPricingTable_5 As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblPricingTable_2 As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblPricingTable_1 As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnPricingTable_5 As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnPricingTable_2 As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnPricingTable_4 As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnPricingTable_3 As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnPricingTable_1 As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblFixedValue As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtFixedValue As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents btnRateSearch As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnSaveAsNew As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnBrowseEffectiveDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnClear As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblMinimumValue As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtMinimumValue As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents chkRetain1 As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents chkRetain2 As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents chkRetain3 As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents chkRetain4 As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents chkRetain5 As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents chkRetainPricingCode As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents chkRetainEndDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents dtpEndDate As LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit
    Friend WithEvents lblEndDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents chkRetainReviewDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents dtpReviewDate As LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit
    Friend WithEvents lblReviewDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents chkRetain9 As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents chkRetain8 As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents chkRetain7 As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents chkRetain6 As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents txtPricingTable_7 As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents txtPricingTable_8 As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents txtPricingTable_9 As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
End Class
