Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraEditors

Partial Class frmPromotionPrice
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponentPart5()
    
        Me.pnlDiscountPer.TabIndex = 26
        '
        'rdoPercentage
        '
        Me.rdoPercentage.AutoCheck = True
        Me.rdoPercentage.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoPercentage.Image = Nothing
        Me.rdoPercentage.Location = New System.Drawing.Point(80, 1)
        Me.rdoPercentage.Name = "rdoPercentage"
        Me.rdoPercentage.Properties.Appearance.Options.UseTextOptions = True
        Me.rdoPercentage.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.rdoPercentage.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoPercentage.Properties.Caption = "Percentage"
        Me.rdoPercentage.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        Me.rdoPercentage.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoPercentage.Size = New System.Drawing.Size(82, 20)
        Me.rdoPercentage.TabIndex = 1
        Me.rdoPercentage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'rdoAmount
        '
        Me.rdoAmount.AutoCheck = True
        Me.rdoAmount.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rdoAmount.EditValue = True
        Me.rdoAmount.Image = Nothing
        Me.rdoAmount.Location = New System.Drawing.Point(7, 1)
        Me.rdoAmount.Name = "rdoAmount"
        Me.rdoAmount.Properties.Appearance.Options.UseTextOptions = True
        Me.rdoAmount.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.rdoAmount.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoAmount.Properties.Caption = "Amount"
        Me.rdoAmount.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        Me.rdoAmount.Properties.GlyphVerticalAlignment = DevExpress.Utils.VertAlignment.Center
        Me.rdoAmount.Size = New System.Drawing.Size(67, 20)
        Me.rdoAmount.TabIndex = 0
        Me.rdoAmount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmPromotionPrice
        '
        Me.Appearance.Options.UseFont = True
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(1079, 635)
        Me.Controls.Add(Me.tabDetails)
        Me.Controls.Add(Me.pnlExit)
        Me.MinimumSize = New System.Drawing.Size(1081, 667)
        Me.Name = "frmPromotionPrice"
        Me.Text = "Promotion Price"
        Me.Theme = LANTAVIA_DX_Controls.enumTheme.Office_2019
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.txtWarehouse.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtCustomerGroup.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtCustomer.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoCustomerGroup.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoCustomer.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtpEndDate.Properties.CalendarTimeProperties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtpEndDate.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtpEffectiveDate.Properties.CalendarTimeProperties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtpEffectiveDate.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtDescription.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoProduct.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoProductGroup.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtProductGroup.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtProduct.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSalesUOM.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSalesQty.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtRepeatLimit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pnlSupplyAltDiscountPer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSupplyAltDiscountPer.ResumeLayout(False)
        CType(Me.rdoSupplyAltPercentage.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoSupplyAltAmount.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Panel1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        CType(Me.rdoDiscountPerUOM.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoPricePerUOM.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtCreditClaim.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grpAltProducts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpAltProducts.ResumeLayout(False)
        CType(Me.grdDiscountProducts, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvDiscountProducts, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSupplier.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pnlAltProductSelection, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlAltProductSelection.ResumeLayout(False)
        CType(Me.rdoSupplyAltProductStyle.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSupplyAltProductStyle.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoMultiSupply.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoSupplyAltProduct.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoSupplyAltProdGroup.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSupplyAltProduct.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSupplyAltProdGroup.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSupplyAltQty.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkSupplierInitiated.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtDiscountPer.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSupplyAltPrice.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtDiscount.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtFreeQty.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoSupplyAlt.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoDiscount.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSupplyAltUOM.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoSupplyFree.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pnlExit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlExit.ResumeLayout(False)
        CType(Me.chkActive.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pnlProductSelection, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlProductSelection.ResumeLayout(False)
        CType(Me.rdoMultiple.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoProductStyle.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtProductStyle.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pnlCustomerSelection, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlCustomerSelection.ResumeLayout(False)
        CType(Me.rdoMultiCustomer.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkLimitRepeats.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grpProducts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpProducts.ResumeLayout(False)
        CType(Me.grdProducts, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvProducts, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grpCustExclusions, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpCustExclusions.ResumeLayout(False)
        CType(Me.grdCustExclusions, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvCustExclusions, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRestrictWarehouse.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtCode.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtEndDate.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtEffectiveDate.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pnlCreditorSelection, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlCreditorSelection.ResumeLayout(False)
        CType(Me.rdoCreditor.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoCreditorGroup.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtCreditor.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtCreditorGroup.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grpCustomers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpCustomers.ResumeLayout(False)
        CType(Me.grdCustomers, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvCustomers, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoAllProducts.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoAnyProducts.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tabDetails, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabDetails.ResumeLayout(False)
        Me.tabQualifying.ResumeLayout(False)
        Me.tabDiscount.ResumeLayout(False)
        CType(Me.pnlDiscountPer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlDiscountPer.ResumeLayout(False)
        CType(Me.rdoPercentage.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rdoAmount.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
