' Handles the alternative-supply part of the promotion price form: a grid of alternative lines,
' each naming a product, a product group or a product style with a unit of measure, plus a
' product-style lookup for the main products grid. Grid key presses and cell edits go to the
' *_ValueChanged and Load*Dets methods. Those methods set up the shared _txtBrowseBox lookup,
' write the chosen ID, code and description back to the focused DataView row, refresh the grid and
' call AddNewAltProductLine so the list keeps ending in one blank line. The grid handlers raise
' the shared _bIsLoading flag while they write cells, so the cell-changed handler is not
' re-entered; the multi-supply radio skips its prompts while the flag is set. The multi-supply
' radio switches between the grid and the single alternative UOM fields.
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraEditors.Controls
Imports DBStructure.Structure_TableSetup
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Interfaces.Classes
Imports LANTAVIA.Enums
Imports System.ComponentModel
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.Utils
Imports DevExpress.XtraReports.UI
Imports DevExpress.Utils.Menu
Imports LANTAVIA.Entities
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraGrid.Views.Tile.ViewInfo
Imports DevExpress.XtraPivotGrid.Data
Imports DevExpress.Office.Licensing
Imports DevExpress.ClipboardSource.SpreadsheetML
Imports DevExpress.XtraExport.Xls

Partial Public Class frmPromotionPrice
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    ''' <summary>
    ''' Sets a product style on the focused line of the main products grid. A line that already has
    ''' a product group or a product is refused. bAlwaysBrowse goes straight to LookupCode. When the
    ''' lookup returns an ID of 0, the row is left as it was, but the grid is still refreshed and
    ''' AddNewProductLine still runs.
    ''' </summary>
    Private Sub LoadProductStyleDets(ByVal bAlwaysBrowse As Boolean)
        Try
            Dim dt As DataView = CType(grdProducts.DataSource, DataView)
            ' Val of an empty or DBNull cell's text is 0, so blank IDs count as not set. For
            ' example, ProductGroupID "" gives 0 and ProductID "15" gives 15, so the message is
            ' shown and nothing is looked up. Or evaluates both sides.
            If Val(dt(grdProducts.CurrentRowIndex)("ProductGroupID").ToString) > 0 Or Val(dt(grdProducts.CurrentRowIndex)("ProductID").ToString) > 0 Then
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_12", MsgBoxStyle.Exclamation)
                Exit Sub
            End If
            ' _txtBrowseBox is shared by every lookup on the form, so each call resets ParamName,
            ' MenuName, DetailsObject and both search fields. Otherwise values left by an earlier
            ' UOM lookup, such as a style ID in SearchField1Value, would carry into this search.
            _txtBrowseBox.Text = gdvProducts.GetFocusedRowCellValue("ProductStyleCode").ToString
            _txtBrowseBox.ParamName = ""
            _txtBrowseBox.MenuName = "mnuIMS_ProductStyle_Listbox"
            _txtBrowseBox.DetailsObject = New clsProductStyle
            _txtBrowseBox.SearchField1Value = ""
            _txtBrowseBox.SearchField2Value = ""
            _txtBrowseBox.LookupCode(bAlwaysBrowse)
            If _txtBrowseBox.ID > 0 Then
                With dt(grdProducts.CurrentRowIndex)
                    .Item("ProductStyleID") = _txtBrowseBox.ID
                    .Item("ProductStyleCode") = _txtBrowseBox.Code
                    .Item("ProductStyleDesc") = _txtBrowseBox.Description

                    'get defualt UOM of product style 
                    .Item("UOMID") = clsProductStyle.GetProductStyleSalesUOM(_txtBrowseBox.ID, _typConnection)
                    ' The code is read back from the UNIT_OF_MEASURE parameter using the ID
                    ' written on the line above, so the two UOM columns stay paired.
                    .Item("UOMCode") = clsParamVar.GetValue(_typConnection, "UNIT_OF_MEASURE", ReturnTypes.ID, .Item("UOMID"), ReturnTypes.Code, False, False)

                    ' Any cell editor still open is closed once the row holds the looked-up
                    ' values.
                    If gdvProducts.ActiveEditor IsNot Nothing Then gdvProducts.CloseEditor()

                    ' The free-text product and group boxes are blanked, since the line now takes
                    ' its item from the chosen style.
                    txtProduct.Text = ""
                    txtProductGroup.Text = ""
                End With

            End If
            grdProducts.RefreshDataSource()
            AddNewProductLine()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Switches between multi-supply (the alternative-products grid) and a single alternative UOM.
    ''' Data changes and prompts are skipped while _bIsLoading is set, but the visibility updates
    ''' after the If block always run.
    ''' </summary>
    Private Sub rdoMultiSupply_CheckedChanged(sender As Object, e As EventArgs) Handles rdoMultiSupply.CheckedChanged
        Try
            If Not _bIsLoading Then

                If Not rdoMultiSupply.Checked Then
                    If grdDiscountProducts.DataSource IsNot Nothing Then
                        Dim dtAltProducts As DataView = CType(grdDiscountProducts.DataSource, DataView)
                        ' A second DataView over the same table gets the row filter, so the grid's
                        ' own view keeps showing every line, blank ones included.
                        dtAltProducts = New DataView(dtAltProducts.Table)

                        ' Only lines that carry a product, a product group or a style count. A
                        ' grid holding only the trailing blank line is cleared without asking.
                        dtAltProducts.RowFilter = "ProductID > 0 OR ProductGroupID > 0 OR ProductStyleID > 0"
                        If dtAltProducts.Count > 0 Then
                            ' Answering No puts the radio back to checked and leaves before the
                            ' visibility updates below, so the grid stays on screen.
                            If _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_6", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                clsCommonFunctions.SetRadioButtonValue(rdoMultiSupply, True, _typConnection)
                                Exit Sub
                            Else
                                ' Rows.Clear removes the rows from the table, and AcceptChanges
                                ' leaves it with no pending changes. AddNewAltProductLine then
                                ' puts back the single blank line the grid expects.
                                dtAltProducts.Table.Rows.Clear()
                                dtAltProducts.Table.AcceptChanges()
                                AddNewAltProductLine()
                            End If
                        End If
                    End If
                End If

                ' Multi-supply forces the discount-per-UOM option on and the alternative-amount
                ' option off.
                If rdoMultiSupply.Checked Then
                    clsCommonFunctions.SetRadioButtonValue(rdoDiscountPerUOM, True, _typConnection)
                    clsCommonFunctions.SetRadioButtonValue(rdoSupplyAltAmount, False, _typConnection)
                End If

            End If
            ' The grid and the single alternative UOM box (label, textbox and browse button) are
            ' shown the opposite way round, so exactly one of them is visible.
            grpAltProducts.Visible = rdoMultiSupply.Checked
            lblSupplyAltUOM.Visible = Not rdoMultiSupply.Checked
            txtSupplyAltUOM.Visible = Not rdoMultiSupply.Checked
            btnBrowseSupplyAltUOM.Visible = Not rdoMultiSupply.Checked

            ' While the grid supplies the lines, the single alternative group, product and style
            ' boxes are made read-only.
            If rdoMultiSupply.Checked Then
                clsCommonFunctions.ChangeReadonlyAdvTextbox(txtSupplyAltProdGroup, True, _typConnection)
                clsCommonFunctions.ChangeReadonlyAdvTextbox(txtSupplyAltProduct, True, _typConnection)
                clsCommonFunctions.ChangeReadonlyAdvTextbox(txtSupplyAltProductStyle, True, _typConnection)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Keeps one trailing blank line in the alternative grid. A row is added when the view is
    ''' empty, or when its last row has a product, group or style ID above 0. For example, if the
    ''' last row has ProductStyleID 7, a new row is added; if the last row is all blank, nothing is
    ''' added, so repeated calls never stack blank lines.
    ''' </summary>
    Private Sub AddNewAltProductLine()
        Try
            Dim blnNewItem As Boolean
            Dim dtAltProducts As DataView = CType(grdDiscountProducts.DataSource, DataView)
            If grdDiscountProducts.DataSource Is Nothing Then Exit Sub
            ' In VIEW mode no rows are ever added.
            If _eMode = enumFormOpeningMode.VIEW Then Exit Sub

            If dtAltProducts.Count = 0 Then
                blnNewItem = True
            Else
                With dtAltProducts.Item(dtAltProducts.Count - 1)
                    If (Val(.Item("ProductID").ToString) > 0 OrElse Val(.Item("ProductGroupID").ToString) > 0) Or
                       Val(.Item("ProductStyleID").ToString) > 0 Then blnNewItem = True

                End With

            End If

            If blnNewItem Then
                ' The new row goes into the underlying table, so the grid's DataView picks it up
                ' when it refreshes.
                dtAltProducts.Table.Rows.Add(dtAltProducts.Table.NewRow)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' A browse key on a lookup column opens that column's lookup with bAlwaysBrowse True, so the
    ''' list is shown even when the typed code would match. Each Load*Dets method catches its own
    ''' errors, so _bIsLoading is always cleared again afterwards.
    ''' </summary>
    Private Sub grdDiscountProducts_ProcessGridKey(sender As Object, e As KeyEventArgs) Handles grdDiscountProducts.ProcessGridKey
        Try
            ' Keys are ignored in VIEW mode, during loading, and when the view is not editable or
            ' is read-only. The Or operators evaluate every condition.
            If _eMode = enumFormOpeningMode.VIEW Or _bIsLoading Or Not gdvDiscountProducts.OptionsBehavior.Editable Or gdvDiscountProducts.OptionsBehavior.ReadOnly Then Exit Sub

            If gcmlFunction.IsBrowseKeyPressed(e) Then
                _bIsLoading = True
                ' Marking the key as handled stops the grid from acting on the browse key itself.
                e.Handled = True
                Select Case gdvDiscountProducts.FocusedColumn.FieldName
                    Case "ProductCode"
                        LoadAltProductDets(True)
                    Case "ProductGroupCode"
                        LoadAltProductGroupDets(True)
                    Case "UOMCode"
                        LoadAltUOMDets(True)
                    Case "ProductStyleCode"
                        LoadAltProductStyleDets(True)
                End Select
                _bIsLoading = False
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sends an edited code cell to its validation routine. _bIsLoading is raised so the cell
    ''' writes made during the lookup do not fire this handler again. It is cleared after the Try
    ''' block, so it resets even when an exception is caught.
    ''' </summary>
    Private Sub gdvDiscountProducts_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles gdvDiscountProducts.CellValueChanged
        Try
            If _bIsLoading Or _eMode = enumFormOpeningMode.VIEW Or grdDiscountProducts.DataSource Is Nothing Then Exit Sub
            _bIsLoading = True
            Select Case e.Column.FieldName
                Case "ProductCode"
                    AltProductCode_ValueChanged()
                Case "ProductGroupCode"
                    AltProductGroupCode_ValueChanged()
                Case "UOMCode"
                    AltUOM_ValueChanged()
                Case "ProductStyleCode"
                    AltProductStyleCode_ValueChanged()
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        _bIsLoading = False
    End Sub

    ''' <summary>
    ''' Gives the editor of each lookup column the system browse-field colour, so the user can see
    ''' which cells accept a browse key.
    ''' </summary>
    Private Sub gdvDiscountProducts_ShownEditor(sender As Object, e As EventArgs) Handles gdvDiscountProducts.ShownEditor
        Try
            If gdvDiscountProducts.OptionsBehavior.ReadOnly Then Exit Sub
            Select Case gdvDiscountProducts.FocusedColumn.FieldName
                Case "ProductCode", "ProductGroupCode", "UOMCode", "ProductStyleCode"
                    gdvDiscountProducts.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#Region "Product Lvl 1"
    ''' <summary>
    ''' Runs after a product code is typed. The product ID and description are cleared first, so a
    ''' code that fails the lookup, or an emptied cell, leaves the line with no product. A product
    ''' group already on the line blocks the product: the code is blanked, a warning is shown and
    ''' the method exits.
    ''' </summary>
    Private Sub AltProductCode_ValueChanged()
        Try
            Dim strFormatName As String = ""
            Dim dt As DataView = CType(grdDiscountProducts.DataSource, DataView)
            strFormatName = gdvDiscountProducts.GetFocusedRowCellValue("ProductCode").ToString
            With dt(grdDiscountProducts.CurrentRowIndex)
                .Item("ProductID") = 0
                .Item("ProductDesc") = ""

                If Val(.Item("ProductGroupID").ToString) > 0 Then
                    _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_5", MsgBoxStyle.Exclamation)
                    .Item("ProductCode") = ""

                    Exit Sub
                End If
            End With

            If strFormatName.Trim = "" Then Exit Sub
            LoadAltProductDets(False)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a product for the focused alternative line, with the same group check as the cell
    ''' handler because the browse key reaches this method directly. On a match it writes the
    ''' product, takes the product's sales UOM as the line's UOM and blanks the three single
    ''' alternative boxes.
    ''' </summary>
    Private Sub LoadAltProductDets(ByVal bAlwaysBrowse As Boolean)
        Try
            Dim dt As DataView = CType(grdDiscountProducts.DataSource, DataView)
            If Val(dt(grdDiscountProducts.CurrentRowIndex)("ProductGroupID").ToString) > 0 Then
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_5", MsgBoxStyle.Exclamation)
                dt(grdDiscountProducts.CurrentRowIndex)("ProductCode") = ""
                Exit Sub
            End If

            _txtBrowseBox.Text = gdvDiscountProducts.GetFocusedRowCellValue("ProductCode").ToString
            _txtBrowseBox.ParamName = ""
            _txtBrowseBox.MenuName = "mnuIMS_Product_Listbox"
            _txtBrowseBox.DetailsObject = New clsProduct
            _txtBrowseBox.SearchField1Value = ""
            _txtBrowseBox.SearchField2Value = ""
            _txtBrowseBox.LookupCode(bAlwaysBrowse)
            If _txtBrowseBox.ID > 0 Then
                ' The full product record is loaded only to read Sales_UOMID. Its code is then
                ' taken from the UNIT_OF_MEASURE parameter.
                Dim objProduct As cls_Product = clsProduct.GetProduct(_typConnection, _txtBrowseBox.ID, False, True)
                With dt(grdDiscountProducts.CurrentRowIndex)
                    .Item("ProductID") = _txtBrowseBox.ID
                    .Item("ProductCode") = _txtBrowseBox.Code
                    .Item("ProductDesc") = _txtBrowseBox.Description

                    .Item("UOMID") = objProduct.Sales_UOMID
                    .Item("UOMCode") = clsParamVar.GetValue(_typConnection, "UNIT_OF_MEASURE", ReturnTypes.ID, objProduct.Sales_UOMID, ReturnTypes.Code, False, False)

                    If gdvDiscountProducts.ActiveEditor IsNot Nothing Then gdvDiscountProducts.CloseEditor()

                    txtSupplyAltProdGroup.Text = ""
                    txtSupplyAltProduct.Text = ""
                    txtSupplyAltProductStyle.Text = ""
                End With

            End If
            grdDiscountProducts.RefreshDataSource()
            AddNewAltProductLine()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Product Lvl 2"
    ''' <summary>
    ''' Product-group counterpart of AltProductCode_ValueChanged. The group ID and description are
    ''' cleared first, and a product already on the line blocks the group.
    ''' </summary>
    Private Sub AltProductGroupCode_ValueChanged()
        Try
            Dim strFormatName As String = ""
            Dim dt As DataView = CType(grdDiscountProducts.DataSource, DataView)
            strFormatName = gdvDiscountProducts.GetFocusedRowCellValue("ProductGroupCode").ToString
            With dt(grdDiscountProducts.CurrentRowIndex)
                .Item("ProductGroupID") = 0
                .Item("ProductGroupDesc") = ""

                If Val(.Item("ProductID").ToString) > 0 Then
                    _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_5", MsgBoxStyle.Exclamation)
                    .Item("ProductGroupCode") = ""

                    Exit Sub
                End If
            End With

            If strFormatName.Trim = "" Then Exit Sub
            LoadAltProductGroupDets(False)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Looks up a product group for the focused alternative line and refuses lines that already
    ''' carry a product. Unlike a product or style pick, a group pick leaves the line's UOM columns
    ''' unchanged.
    ''' </summary>
    Private Sub LoadAltProductGroupDets(ByVal bAlwaysBrowse As Boolean)
        Try
            Dim dt As DataView = CType(grdDiscountProducts.DataSource, DataView)
            If Val(dt(grdDiscountProducts.CurrentRowIndex)("ProductID").ToString) > 0 Then
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_5", MsgBoxStyle.Exclamation)
                dt(grdDiscountProducts.CurrentRowIndex)("ProductGroupCode") = ""
                Exit Sub
            End If

            _txtBrowseBox.Text = gdvDiscountProducts.GetFocusedRowCellValue("ProductGroupCode").ToString
            ' Groups are looked up through the PRODUCT_GROUP parameter list instead of a menu, so
            ' MenuName and DetailsObject are cleared.
            _txtBrowseBox.ParamName = "PRODUCT_GROUP"
            _txtBrowseBox.MenuName = ""
            _txtBrowseBox.DetailsObject = Nothing
            _txtBrowseBox.SearchField1Value = ""
            _txtBrowseBox.SearchField2Value = ""
            _txtBrowseBox.LookupCode(bAlwaysBrowse)
            If _txtBrowseBox.ID > 0 Then
                With dt(grdDiscountProducts.CurrentRowIndex)
                    .Item("ProductGroupID") = _txtBrowseBox.ID
                    .Item("ProductGroupCode") = _txtBrowseBox.Code
                    .Item("ProductGroupDesc") = _txtBrowseBox.Description

                    If gdvDiscountProducts.ActiveEditor IsNot Nothing Then gdvDiscountProducts.CloseEditor()

                    txtSupplyAltProdGroup.Text = ""
                    txtSupplyAltProduct.Text = ""
                    txtSupplyAltProductStyle.Text = ""
                End With

            End If
            grdDiscountProducts.RefreshDataSource()
            AddNewAltProductLine()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "UOM"

    ''' <summary>
    ''' The UOM ID is zeroed before the lookup, so a code that is emptied or not found leaves the
    ''' line with UOMID 0.
    ''' </summary>
    Private Sub AltUOM_ValueChanged()
        Try
            Dim dt As DataView = CType(grdDiscountProducts.DataSource, DataView)
            Dim strUOMCode As String = gdvDiscountProducts.GetFocusedRowCellValue("UOMCode").ToString

            dt(grdDiscountProducts.CurrentRowIndex)("UOMID") = 0

            If strUOMCode.Trim = "" Then Exit Sub
            LoadAltUOMDets(False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Offers only the UOMs of the line's own item. The product takes priority, then the style,
    ''' then the group. For example, ProductID 0, ProductStyleID 4 and ProductGroupID 9 open the
    ''' style UOM list with SearchField1Value "4" and SearchField2Value "-1".
    ''' </summary>
    Private Sub LoadAltUOMDets(ByVal bAlwaysBrowse As Boolean)
        Try
            Dim dt As DataView = CType(grdDiscountProducts.DataSource, DataView)
            Dim lngProductID As Long = CLng(Val(dt(grdDiscountProducts.CurrentRowIndex)("ProductID").ToString))
            Dim lngProductGroupID As Long = CLng(Val(dt(grdDiscountProducts.CurrentRowIndex)("ProductGroupID").ToString))
            Dim lngProductStyleID As Long = CLng(Val(dt(grdDiscountProducts.CurrentRowIndex)("ProductStyleID").ToString))

            ' A UOM can only be picked from the units of a product, a group or a style, so lines
            ' with none of them are skipped.
            If lngProductID = 0 And lngProductGroupID = 0 And lngProductStyleID = 0 Then Exit Sub

            _txtBrowseBox.Text = gdvDiscountProducts.GetFocusedRowCellValue("UOMCode").ToString

            _txtBrowseBox.ParamName = ""

            If lngProductID > 0 Then
                _txtBrowseBox.MenuName = "mnuProductUOM_Listbox"
                ' The product UOM list is filtered through SearchCondition on ProductID rather
                ' than through the search fields, which are blanked here.
                _txtBrowseBox.SearchCondition("ProductID") = lngProductID
                _txtBrowseBox.SearchField1Value = ""
                _txtBrowseBox.SearchField2Value = ""
            ElseIf lngProductStyleID > 0 Then
                _txtBrowseBox.MenuName = "mnuProductStyleUOM_Listbox"
                _txtBrowseBox.SearchField1Value = CStr(lngProductStyleID)
                _txtBrowseBox.SearchField2Value = CStr(-1)
            Else
                _txtBrowseBox.MenuName = "mnuProductGroupUOM_Listbox"
                _txtBrowseBox.SearchField1Value = CStr(lngProductGroupID)
                _txtBrowseBox.SearchField2Value = CStr(-1)
            End If

            _txtBrowseBox.DetailsObject = Nothing
            _txtBrowseBox.LookupCode(bAlwaysBrowse)
            If _txtBrowseBox.ID > 0 Then
                With dt(grdDiscountProducts.CurrentRowIndex)

                    'BY FILLING THE UOM NUMERICAL VALUE, IT WILL READ THE VALUE DURING MASTER ENTRY FORM SAVING
                    If lngProductID > 0 Then
                        ' The product UOM list returns the unit in NumericValue, while the style
                        ' and group lists return it as ID, so the column's source depends on which
                        ' list was used.
                        .Item("UOMID") = _txtBrowseBox.NumericValue
                    Else
                        .Item("UOMID") = _txtBrowseBox.ID
                    End If
                    .Item("UOMCode") = _txtBrowseBox.Code

                    ' The editor is not closed here. Its text is set to the resolved code so the
                    ' open cell shows it.
                    If gdvDiscountProducts.ActiveEditor IsNot Nothing Then gdvDiscountProducts.ActiveEditor.Text = _txtBrowseBox.Code

                End With

            End If
            grdDiscountProducts.RefreshDataSource()
            AddNewAltProductLine()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Product Style"

    ''' <summary>
    ''' Style counterpart of the product and group handlers. The style ID and description are
    ''' cleared first, and a line that already has a product or a group has its style code blanked.
    ''' </summary>
    Private Sub AltProductStyleCode_ValueChanged()
        Try
            Dim strFormatName As String = ""
            Dim dt As DataView = CType(grdDiscountProducts.DataSource, DataView)
            strFormatName = gdvDiscountProducts.GetFocusedRowCellValue("ProductStyleCode").ToString

            With dt(grdDiscountProducts.CurrentRowIndex)
                .Item("ProductStyleID") = 0
                .Item("ProductStyleDesc") = ""

                If Val(.Item("ProductID").ToString) > 0 Or Val(.Item("ProductGroupID").ToString) > 0 Then
                    _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_12", MsgBoxStyle.Exclamation)
                    .Item("ProductStyleCode") = ""

                    Exit Sub
                End If
            End With

            If strFormatName.Trim = "" Then Exit Sub
            LoadAltProductStyleDets(False)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a product style for the focused alternative line. On a match it writes the style,
    ''' blanks the three single alternative boxes and fills the line's UOM with the style's sales
    ''' UOM.
    ''' </summary>
    Private Sub LoadAltProductStyleDets(ByVal bAlwaysBrowse As Boolean)
        Try
            Dim dt As DataView = CType(grdDiscountProducts.DataSource, DataView)
            ' A line with a product or a product group gets a warning and its style code is blanked.
            If Val(dt(grdDiscountProducts.CurrentRowIndex)("ProductID").ToString) > 0 Or Val(dt(grdDiscountProducts.CurrentRowIndex)("ProductGroupID").ToString) > 0 Then
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_12", MsgBoxStyle.Exclamation)
                dt(grdDiscountProducts.CurrentRowIndex)("ProductStyleCode") = ""
                Exit Sub
            End If

            _txtBrowseBox.Text = gdvDiscountProducts.GetFocusedRowCellValue("ProductStyleCode").ToString
            _txtBrowseBox.ParamName = ""
            _txtBrowseBox.MenuName = "mnuIMS_ProductStyle_Listbox"
            _txtBrowseBox.DetailsObject = New clsProductStyle
            _txtBrowseBox.SearchField1Value = ""
            _txtBrowseBox.SearchField2Value = ""
            _txtBrowseBox.LookupCode(bAlwaysBrowse)
            If _txtBrowseBox.ID > 0 Then
                With dt(grdDiscountProducts.CurrentRowIndex)
                    .Item("ProductStyleID") = _txtBrowseBox.ID
                    .Item("ProductStyleCode") = _txtBrowseBox.Code
                    .Item("ProductStyleDesc") = _txtBrowseBox.Description

                    If gdvDiscountProducts.ActiveEditor IsNot Nothing Then gdvDiscountProducts.CloseEditor()

                    txtSupplyAltProdGroup.Text = ""
                    txtSupplyAltProduct.Text = ""
                    txtSupplyAltProductStyle.Text = ""

                    'get defualt UOM of product style 
                    .Item("UOMID") = clsProductStyle.GetProductStyleSalesUOM(_txtBrowseBox.ID, _typConnection)
                    ' The code is read back from the UOMID just written. If the style has no sales
                    ' UOM, the code comes from whatever GetValue returns for that ID.
                    .Item("UOMCode") = clsParamVar.GetValue(_typConnection, "UNIT_OF_MEASURE", ReturnTypes.ID, .Item("UOMID"), ReturnTypes.Code, False, False)

                End With

            End If
            grdDiscountProducts.RefreshDataSource()
            AddNewAltProductLine()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Choosing the alternative-amount option shows the amount label and hides the percentage
    ''' label. Unchecking this radio changes neither label.
    ''' </summary>
    Private Sub rdoSupplyAltAmount_CheckedChanged(sender As Object, e As EventArgs) Handles rdoSupplyAltAmount.CheckedChanged
        Try
            If rdoSupplyAltAmount.Checked Then
                lblSupplyAltAmount.Visible = True
                lblSupplyAltPerc.Visible = False
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
