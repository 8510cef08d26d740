Partial Public Class frmProductPriceLevelsListing
	Inherits AdvancedSearch.Listing

#Region " Windows Form Designer generated code "

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
    Private components As System.ComponentModel.IContainer
    <System.Diagnostics.DebuggerStepThrough()>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents lblProduct As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtProduct As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseProduct As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtListPriceDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox
    Friend WithEvents lblListPriceDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblUOM As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnBrowseUOM As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents txtUOM As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
    Friend WithEvents btnBrowseListPrice As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblProduct = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtProduct = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.btnBrowseProduct = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.txtListPriceDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox()
        Me.lblListPriceDate = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.btnBrowseListPrice = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.btnBrowseUOM = New LANTAVIA_DX_Controls.LANTAVIA_DX_Button()
        Me.lblUOM = New LANTAVIA_DX_Controls.LANTAVIA_DX_Label()
        Me.txtUOM = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced()
        Me.pnButtons.SuspendLayout()
        Me.GBoxSearch.SuspendLayout()
        CType(Me.dgListing, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GBoxSearch
        '
        Me.GBoxSearch.Controls.Add(Me.lblUOM)
        Me.GBoxSearch.Controls.Add(Me.txtListPriceDate)
        Me.GBoxSearch.Controls.Add(Me.btnBrowseUOM)
        Me.GBoxSearch.Controls.Add(Me.lblListPriceDate)
        Me.GBoxSearch.Controls.Add(Me.btnBrowseListPrice)
        Me.GBoxSearch.Controls.Add(Me.btnBrowseProduct)
        Me.GBoxSearch.Controls.Add(Me.txtUOM)
        Me.GBoxSearch.Controls.Add(Me.txtProduct)
        Me.GBoxSearch.Controls.Add(Me.lblProduct)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnAdvSearch, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnClrAdvSearch, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lstCondition, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lblProduct, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtProduct, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtUOM, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnBrowseProduct, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtSearch, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnBrowseListPrice, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lblListPriceDate, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnBrowseUOM, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtListPriceDate, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lblUOM, 0)
        '
        'lblProduct
        '
        Me.lblProduct.Location = New System.Drawing.Point(2, 43)
        Me.lblProduct.Name = "lblProduct"
        Me.lblProduct.Size = New System.Drawing.Size(90, 20)
        Me.lblProduct.TabIndex = 52
        Me.lblProduct.Text = "Product"
        Me.lblProduct.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtProduct
        '
        Me.txtProduct.AlwaysExactMatch = False
        Me.txtProduct.BrowseButton = Me.btnBrowseProduct
        Me.txtProduct.Code = ""
        Me.txtProduct.Description = ""
        Me.txtProduct.DetailsObject = Nothing
        Me.txtProduct.DisableMoveToNextField = False
        Me.txtProduct.ID = CType(0, Long)
        Me.txtProduct.Location = New System.Drawing.Point(93, 43)
        Me.txtProduct.MenuName = "mnuIMS_Product_Listbox"
        Me.txtProduct.Mode = LANTAVIA_DX_Controls.DisplayMode.Browse
        Me.txtProduct.Name = "txtProduct"
        Me.txtProduct.NumericValue = 0
        Me.txtProduct.ParamName = ""
        Me.txtProduct.SearchField1Value = ""
        Me.txtProduct.SearchField2Value = ""
        Me.txtProduct.Size = New System.Drawing.Size(263, 20)
        Me.txtProduct.SuppressLookup = False
        Me.txtProduct.TabIndex = 53
        '
        'btnBrowseProduct
        '
        Me.btnBrowseProduct.Location = New System.Drawing.Point(360, 43)
        Me.btnBrowseProduct.Name = "btnBrowseProduct"
        Me.btnBrowseProduct.Size = New System.Drawing.Size(23, 20)
        Me.btnBrowseProduct.TabIndex = 54
        Me.btnBrowseProduct.Text = "..."
        '
        'txtListPriceDate
        '
        Me.txtListPriceDate.BackColor = System.Drawing.Color.LightYellow
        Me.txtListPriceDate.Location = New System.Drawing.Point(287, 66)
        Me.txtListPriceDate.MaxLength = 50
        Me.txtListPriceDate.Name = "txtListPriceDate"
        Me.txtListPriceDate.ReadOnly = True
        Me.txtListPriceDate.Size = New System.Drawing.Size(69, 20)
        Me.txtListPriceDate.TabIndex = 57
        Me.txtListPriceDate.Tag = "DATE_Short"
        '
        'lblListPriceDate
        '
        Me.lblListPriceDate.Location = New System.Drawing.Point(184, 66)
        Me.lblListPriceDate.Name = "lblListPriceDate"
        Me.lblListPriceDate.Size = New System.Drawing.Size(101, 20)
        Me.lblListPriceDate.TabIndex = 56
        Me.lblListPriceDate.Text = "List Price Date"
        Me.lblListPriceDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseListPrice
        '
        Me.btnBrowseListPrice.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnBrowseListPrice.Location = New System.Drawing.Point(360, 66)
        Me.btnBrowseListPrice.Name = "btnBrowseListPrice"
        Me.btnBrowseListPrice.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseListPrice.TabIndex = 55
        Me.btnBrowseListPrice.Text = "..."
        '
        'btnBrowseUOM
        '
        Me.btnBrowseUOM.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnBrowseUOM.Location = New System.Drawing.Point(172, 67)
        Me.btnBrowseUOM.Name = "btnBrowseUOM"
        Me.btnBrowseUOM.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseUOM.TabIndex = 55
        Me.btnBrowseUOM.Text = "..."
        '
        'lblUOM
        '
        Me.lblUOM.Location = New System.Drawing.Point(2, 67)
        Me.lblUOM.Name = "lblUOM"
        Me.lblUOM.Size = New System.Drawing.Size(90, 20)
        Me.lblUOM.TabIndex = 56
        Me.lblUOM.Text = "UOM"
        Me.lblUOM.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtUOM
        '
        Me.txtUOM.AlwaysExactMatch = False
        Me.txtUOM.BrowseButton = Me.btnBrowseUOM
        Me.txtUOM.Code = ""
        Me.txtUOM.Description = ""
        Me.txtUOM.DetailsObject = Nothing
        Me.txtUOM.DisableMoveToNextField = False
        Me.txtUOM.ID = CType(0, Long)
        Me.txtUOM.Location = New System.Drawing.Point(93, 68)
        Me.txtUOM.MenuName = ""
        Me.txtUOM.Mode = LANTAVIA_DX_Controls.DisplayMode.Browse
        Me.txtUOM.Name = "txtUOM"
        Me.txtUOM.NumericValue = 0
        Me.txtUOM.ParamName = "UNIT_OF_MEASURE"
        Me.txtUOM.SearchField1Value = ""
        Me.txtUOM.SearchField2Value = ""
        Me.txtUOM.Size = New System.Drawing.Size(77, 20)
        Me.txtUOM.SuppressLookup = False
        Me.txtUOM.TabIndex = 53
        '
        'frmProductPriceLevelsListing
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(837, 492)
        Me.Name = "frmProductPriceLevelsListing"
        Me.Text = "Product Price Levels"
        Me.pnButtons.ResumeLayout(False)
        Me.GBoxSearch.ResumeLayout(False)
        Me.GBoxSearch.PerformLayout()
        CType(Me.dgListing, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
