Partial Class frmPricing
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    Friend WithEvents txtPricingTable_6 As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnPricingTable_9 As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblPricingTable_8 As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnPricingTable_6 As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnPricingTable_8 As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblPricingTable_7 As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblPricingTable_9 As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnPricingTable_7 As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblPricingTable_6 As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblNotes As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtNotes As LANTAVIA_DX_Controls.LANTAVIA_DX_Memobox
    Friend WithEvents lblQtyBreak As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtSupplier As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseSupplier As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblSupplier As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblClaimAmount As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtClaimAmount As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents chkSupplierInit As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents grdQtyBreak As LANTAVIAGrid.XtraDBGrid
    Friend WithEvents gdvQtyBreak As LANTAVIAGrid.XtraDBGridView
    Friend WithEvents grdPricingAuditLog As LANTAVIAGrid.XtraDBGrid
    Friend WithEvents gdvPricingAuditLog As LANTAVIAGrid.XtraDBGridView
    Friend WithEvents lblPricingAuditLog As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblMaximumQtyType As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnBrowseMaximumQtyType As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtMaximumQtyType As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents lblMaximumValue As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtMaximumQty As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents chkRetain12 As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents txtPricingTable_12 As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnPricingTable_12 As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblPricingTable_12 As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents chkRetain11 As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents txtPricingTable_11 As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnPricingTable_11 As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblPricingTable_11 As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents chkRetain10 As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents txtPricingTable_10 As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnPricingTable_10 As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblPricingTable_10 As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblComments As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtComments As LANTAVIA_DX_Controls.LANTAVIA_DX_Memobox
    Friend WithEvents chkRetainEffectiveDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
End Class
