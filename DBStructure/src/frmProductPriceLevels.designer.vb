Partial Class frmProductPriceLevels
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    Friend WithEvents rdoIncreaseBy As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents pnlType As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents rdoDollars As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents rdoPercents As LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton
    Friend WithEvents lblReportGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnBrowseReportGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtReportGroup As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseUOM As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblUOM As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtUOM As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents chkActive As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents grdPriceLevelSelect As LANTAVIAGrid.XtraDBGrid
    Friend WithEvents gdvPriceLevelSelect As LANTAVIAGrid.XtraDBGridView
    Friend WithEvents chkApplyGridPct As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Private WithEvents pnlLegendStyle As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Private WithEvents lblLegendStyle As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnBrowseProductStyle As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents lblProductStyle As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtProductStyle As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents pnlTop As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents splLeft As LANTAVIA_DX_Controls.LANTAVIA_DX_Splitter
    Friend WithEvents splRight As LANTAVIA_DX_Controls.LANTAVIA_DX_Splitter
    Friend WithEvents chkPriceByProductStyle As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents grdPriceLevel As LANTAVIAGrid.XtraDBGrid
    Friend WithEvents gdvPriceLevel As LANTAVIAGrid.XtraDBGridView
    Friend WithEvents chkRounding As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
End Class
