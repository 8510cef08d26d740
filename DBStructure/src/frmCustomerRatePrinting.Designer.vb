<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCustomerRatePrinting
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents txtCustomer As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents dtePriceListDate As LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit
    Friend WithEvents chkInclCommodityRates As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents lblCustomer As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblPriceListDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnPrint As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnTestRateCard As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnCustomer As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        txtCustomer = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        dtePriceListDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_DateEdit()
        chkInclCommodityRates = New LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox()
        lblCustomer = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        btnCustomer = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        lblPriceListDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        btnPrint = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        btnExit = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        btnTestRateCard = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        SuspendLayout()
        ' 
        ' txtCustomer
        ' 
        txtCustomer.AlwaysExactMatch = False
        txtCustomer.BrowseButton = Nothing
        txtCustomer.BrowseButtonExist = True
        txtCustomer.Code = ""
        txtCustomer.Description = ""
        txtCustomer.DetailsObject = Nothing
        txtCustomer.DisableMoveToNextField = False
        txtCustomer.DoNotBrowseEmpty = False
        txtCustomer.ID = 0L
        txtCustomer.Location = New Point(117, 20)
        txtCustomer.MaxLength = 20
        txtCustomer.MenuName = "mnudebtor_listbox"
        txtCustomer.Mode = LANTAVIA_DX_Controls.DisplayMode.Edit
        txtCustomer.Name = "txtCustomer"
        txtCustomer.NumericValue = 0D
        txtCustomer.ParamName = ""
        txtCustomer.SearchField1Value = ""
        txtCustomer.SearchField2Value = ""
        txtCustomer.Size = New Size(143, 20)
        txtCustomer.SuppressLookup = False
        txtCustomer.TabIndex = 1
        ' 
        ' dtePriceListDate
        ' 
        dtePriceListDate.Checked = False
        dtePriceListDate.CustomFormat = "ddd, dd MMM yyyy"
        dtePriceListDate.Format = DateTimePickerFormat.Custom
        dtePriceListDate.Location = New Point(117, 44)
        dtePriceListDate.Name = "dtePriceListDate"
        dtePriceListDate.Size = New Size(143, 20)
        dtePriceListDate.TabIndex = 4
        ' 
        ' chkInclCommodityRates
        ' 
        chkInclCommodityRates.Checked = True
        chkInclCommodityRates.CheckState = CheckState.Checked
        chkInclCommodityRates.Location = New Point(117, 68)
        chkInclCommodityRates.Name = "chkInclCommodityRates"
        chkInclCommodityRates.Size = New Size(233, 20)
        chkInclCommodityRates.TabIndex = 5
        chkInclCommodityRates.Text = "Includes Commodity Rates (If any)."
        ' 
        ' lblCustomer
        ' 
        lblCustomer.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblCustomer.Location = New Point(17, 18)
        lblCustomer.Name = "lblCustomer"
        lblCustomer.Size = New Size(92, 24)
        lblCustomer.TabIndex = 0
        lblCustomer.Text = "Customer"
        lblCustomer.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' btnCustomer
        ' 
        btnCustomer.Location = New Point(265, 20)
        btnCustomer.Name = "btnCustomer"
        btnCustomer.Size = New Size(24, 20)
        btnCustomer.TabIndex = 2
        btnCustomer.Text = "..."
        ' 
        ' lblPriceListDate
        ' 
        lblPriceListDate.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblPriceListDate.Location = New Point(24, 45)
        lblPriceListDate.Name = "lblPriceListDate"
        lblPriceListDate.Size = New Size(85, 24)
        lblPriceListDate.TabIndex = 3
        lblPriceListDate.Text = "Price List Date"
        lblPriceListDate.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' btnPrint
        ' 
        btnPrint.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnPrint.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        btnPrint.Location = New Point(219, 127)
        btnPrint.Name = "btnPrint"
        btnPrint.Size = New Size(76, 24)
        btnPrint.TabIndex = 6
        btnPrint.Text = "&Print"
        ' 
        ' btnExit
        ' 
        btnExit.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnExit.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        btnExit.Location = New Point(301, 127)
        btnExit.Name = "btnExit"
        btnExit.Size = New Size(72, 24)
        btnExit.TabIndex = 7
        btnExit.Text = "E&xit"
        ' 
        ' btnTestRateCard
        ' 
        btnTestRateCard.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnTestRateCard.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        btnTestRateCard.ForeColor = Color.Red
        btnTestRateCard.Location = New Point(12, 127)
        btnTestRateCard.Name = "btnTestRateCard"
        btnTestRateCard.Size = New Size(76, 24)
        btnTestRateCard.TabIndex = 8
        btnTestRateCard.Text = "&Test"
        ' 
        ' frmCustomerRatePrinting
        ' 
        AutoScaleBaseSize = New Size(5, 13)
        ClientSize = New Size(380, 159)
        Controls.Add(btnTestRateCard)
        Controls.Add(btnPrint)
        Controls.Add(btnExit)
        Controls.Add(txtCustomer)
        Controls.Add(dtePriceListDate)
        Controls.Add(chkInclCommodityRates)
        Controls.Add(lblCustomer)
        Controls.Add(btnCustomer)
        Controls.Add(lblPriceListDate)
        MinimumSize = New Size(388, 193)
        Name = "frmCustomerRatePrinting"
        StartPosition = FormStartPosition.CenterParent
        Text = "Customer Rate Printing"
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
