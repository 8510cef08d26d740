Imports System.Windows.Forms
Imports CommonLibrary
Imports AdvancedSearch
Imports DBConnector.DBConnector
Imports DBConnector.clsDBConnector
Imports System.ComponentModel
Imports Twilio.Types
Imports System.Data.Common
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.Spreadsheet

Partial Public Class frmPromotionPrice
	Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form
	Implements CentralHandlerLibrary.IDocumentID

	Private _bIsLoading As Boolean
	Private _eMode As LANTAVIA.Enums.enumFormOpeningMode
	Private _ttpLastUpdated As ToolTip
	Private _txtBrowseBox As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
	Private _iLastToolTipRow As Integer
	Private _sLastTooltipCol As String
	Private _bToolTipDisplayed As Boolean
	Private _sMultiplierMessage As String
	Private _sMinOrderMessage As String

	Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

	Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
		MyBase.New()

		_typConnection = typConnection

		' This call is required by the Windows Form Designer.
		InitializeComponent()

	End Sub

	Private Sub LoadCustExclDeliveryRunDets(bAlwaysBrowse As Boolean)
		Try

			Dim dvCustExcl As DataView
			dvCustExcl = CType(grdCustExclusions.DataSource, DataView)

			' This is repeated here because the browse key path reaches this method without
			' passing the checks in the ValueChanged handler.
			If Val(dvCustExcl(grdCustExclusions.CurrentRowIndex)("CustomerID").ToString) > 0 Or Val(dvCustExcl(grdCustExclusions.CurrentRowIndex)("CustomerGroupID").ToString) > 0 Then
				_typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", MsgBoxStyle.Exclamation)
				dvCustExcl(grdCustExclusions.CurrentRowIndex)("DeliveryRunCode") = ""
				Exit Sub
			End If

			_txtBrowseBox.Text = gdvCustExclusions.GetFocusedRowCellValue("DeliveryRunCode").ToString
			_txtBrowseBox.ParamName = ""
			_txtBrowseBox.MenuName = "mnudeliveryrun_Listbox"
			_txtBrowseBox.DetailsObject = New clsDeliveryRun
			_txtBrowseBox.LookupCode(bAlwaysBrowse)

			If _txtBrowseBox.ID > 0 Then
				With dvCustExcl(grdCustExclusions.CurrentRowIndex)
					.Item("DeliveryRunID") = _txtBrowseBox.ID
					.Item("DeliveryRunCode") = _txtBrowseBox.Code
					If gdvCustExclusions.ActiveEditor IsNot Nothing Then
						gdvCustExclusions.ActiveEditor.Text = _txtBrowseBox.Code
					End If
				End With
			End If

			grdCustExclusions.RefreshDataSource()

			AddNewExcludeCustLine()

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub CustExclDeliveryRunCode_ValueChanged()
		Try
			Dim sCode As String = ""
			Dim dvCustExcl As DataView
			dvCustExcl = CType(grdCustExclusions.DataSource, DataView)

			sCode = gdvCustExclusions.GetFocusedRowCellValue("DeliveryRunCode").ToString

			With dvCustExcl(grdCustExclusions.CurrentRowIndex)
				.Item("DeliveryRunID") = 0
				' An exclusion row holds only one of customer, customer group or delivery run. If
				' either of the others is already set, the delivery run code is blanked.
				If Val(.Item("CustomerGroupID").ToString) > 0 Or Val(.Item("CustomerID").ToString) > 0 Then
					_typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", MsgBoxStyle.Exclamation)
					.Item("DeliveryRunCode") = ""
					Exit Sub
				End If
			End With

			' An empty code leaves the row cleared and skips the lookup.
			If sCode.Trim = "" Then Exit Sub

			LoadCustExclDeliveryRunDets(False)

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub CustExclCustomerGroupCode_ValueChanged()
		Try
			Dim sCode As String = ""
			Dim dvCustExcl As DataView
			dvCustExcl = CType(grdCustExclusions.DataSource, DataView)

			sCode = gdvCustExclusions.GetFocusedRowCellValue("CustomerGroupCode").ToString

			With dvCustExcl(grdCustExclusions.CurrentRowIndex)
				.Item("CustomerGroupID") = 0
				.Item("CustomerGroupDesc") = ""
				' A customer group is rejected when the row already has a customer.
				If Val(.Item("CustomerID").ToString) > 0 Then
					_typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", MsgBoxStyle.Exclamation)
					.Item("CustomerGroupCode") = ""
					Exit Sub
				End If
			End With

			If sCode.Trim = "" Then Exit Sub

			LoadCustExclCustomerGroupDets(False)

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub LoadCustExclCustomerGroupDets(bAlwaysBrowse As Boolean)
		Try

			Dim dvCustExcl As DataView
			dvCustExcl = CType(grdCustExclusions.DataSource, DataView)

			If Val(dvCustExcl(grdCustExclusions.CurrentRowIndex)("CustomerID").ToString) > 0 Or Val(dvCustExcl(grdCustExclusions.CurrentRowIndex)("DeliveryRunID").ToString) > 0 Then
				_typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", MsgBoxStyle.Exclamation)
				dvCustExcl(grdCustExclusions.CurrentRowIndex)("CustomerGroupCode") = ""
				Exit Sub
			End If

			_txtBrowseBox.Text = gdvCustExclusions.GetFocusedRowCellValue("CustomerGroupCode").ToString
			_txtBrowseBox.ParamName = "CUSTOMER_GROUP"
			_txtBrowseBox.MenuName = ""
			_txtBrowseBox.DetailsObject = Nothing
			_txtBrowseBox.SearchField1Value = ""
			_txtBrowseBox.SearchField2Value = ""
			_txtBrowseBox.LookupCode(bAlwaysBrowse)

			If _txtBrowseBox.ID > 0 Then
				With dvCustExcl(grdCustExclusions.CurrentRowIndex)
					.Item("CustomerGroupID") = _txtBrowseBox.ID
					.Item("CustomerGroupCode") = _txtBrowseBox.Code
					.Item("CustomerGroupDesc") = _txtBrowseBox.Description
					If gdvCustExclusions.ActiveEditor IsNot Nothing Then
						gdvCustExclusions.ActiveEditor.Text = _txtBrowseBox.Code
					End If
				End With
			End If

			grdCustExclusions.RefreshDataSource()

			AddNewExcludeCustLine()

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub AddNewExcludeCustLine()
		Try

			Dim dvCustExcl As DataView
			Dim bIsNewLineNeeded As Boolean

			If grdCustExclusions.DataSource Is Nothing Then Exit Sub
			dvCustExcl = CType(grdCustExclusions.DataSource, DataView)

			If _eMode = LANTAVIA.Enums.enumFormOpeningMode.View Then Exit Sub

			If dvCustExcl.Count = 0 Then
				bIsNewLineNeeded = True
			Else
				With dvCustExcl(dvCustExcl.Count - 1)
					If Val(.Item("CustomerID").ToString) > 0 OrElse Val(.Item("CustomerGroupID").ToString) > 0 OrElse Val(.Item("DeliveryRunID").ToString) > 0 Then
						bIsNewLineNeeded = True
					End If
				End With
			End If

			If bIsNewLineNeeded Then
				dvCustExcl.Table.Rows.Add(dvCustExcl.Table.NewRow())
			End If

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

#Region "Product Prices Grid"
	Private Sub AddNewProductLine()

		Try

			Dim dvProduct As DataView
			Dim bIsNewLineNeeded As Boolean

			dvProduct = CType(grdProducts.DataSource, DataView)
			If grdProducts.DataSource Is Nothing Then Exit Sub

			' Rows are never added in View mode.
			If _eMode = LANTAVIA.Enums.enumFormOpeningMode.View Then Exit Sub

			' The grid keeps exactly one blank trailing row for new entries. A row is added only
			' when the view is empty, or when the last row has a product, group or style ID.
			If dvProduct.Count = 0 Then
				bIsNewLineNeeded = True
			Else
				With dvProduct(dvProduct.Count - 1)
					If Val(.Item("ProductID").ToString) > 0 OrElse Val(.Item("ProductGroupID").ToString) > 0 OrElse Val(.Item("ProductstyleID").ToString) > 0 Then
						bIsNewLineNeeded = True
					End If
				End With
			End If

			If bIsNewLineNeeded Then
				dvProduct.Table.Rows.Add(dvProduct.Table.NewRow())
			End If

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub grdProducts_ProcessGridKey(ByVal sender As Object, _
																 ByVal e As System.Windows.Forms.KeyEventArgs) _
																Handles grdProducts.ProcessGridKey
		Try
			If _eMode = LANTAVIA.Enums.enumFormOpeningMode.View Or _bIsLoading _
			Or Not gdvProducts.OptionsBehavior.Editable Or gdvProducts.OptionsBehavior.ReadOnly Then Exit Sub

			If gcmlFunction.IsBrowseKeyPressed(e) = True Then
				' The flag is held while browsing, so the cell writes made by the lookup do not
				' re-enter CellValueChanged and start a second lookup.
				_bIsLoading = True
				e.Handled = True

				Select Case gdvProducts.FocusedColumn.FieldName
					Case "ProductCode" : LoadProductDets(True)
					Case "ProductGroupCode" : LoadProductGroupDets(True)
					Case "UOMCode" : LoadUOMDets(True)
					Case "ProductStyleCode" : LoadProductStyleDets(True)
				End Select
				_bIsLoading = False
			End If

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub gdvProducts_CellValueChanged(
	ByVal sender As Object, ByVal e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs) Handles gdvProducts.CellValueChanged
		Try
			If _bIsLoading Or _eMode = LANTAVIA.Enums.enumFormOpeningMode.View Or grdProducts.DataSource Is Nothing Then Exit Sub

			' Every handler below writes cells in the focused row. The flag stops those writes
			' from firing this event again.
			_bIsLoading = True

			Select Case e.Column.FieldName
				Case "ProductCode" : ProductCode_ValueChanged()
				Case "ProductGroupCode" : ProductGroupCode_ValueChanged()
				Case "UOMCode" : UOM_ValueChanged()
				Case "ProductStyleCode" : ProductStyleCode_ValueChanged()
			End Select

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
		' The flag is reset outside the Try, so it is cleared even when a handler throws.
		_bIsLoading = False
	End Sub

	Private Sub gdvProducts_ShownEditor(ByVal sender As Object, ByVal e As System.EventArgs) Handles gdvProducts.ShownEditor
		Try
			If gdvProducts.OptionsBehavior.ReadOnly Then Exit Sub

			Select Case gdvProducts.FocusedColumn.FieldName
				Case "ProductCode", "ProductGroupCode", "UOMCode", "ProductStyleCode"
					' The lookup columns are coloured as browse fields while they are being
					' edited.
					gdvProducts.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
			End Select

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub gdvProducts_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles gdvProducts.MouseMove
		Try
			Dim iX As Integer = 0
			Dim iY As Integer = 0
			Dim sMessage As String = ""
			Dim bIsOnTipCell, bIsNewCell As Boolean
			Dim hitInfo As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo = gdvProducts.CalcHitInfo(New Point(e.X, e.Y))
			Dim bShowTip As Boolean

			With grdProducts
				' Only the Multiplier and MinOrderDays cells get a tip. A row handle below 0 is
				' not a data row, so it is skipped.
				bIsOnTipCell = .DataSource IsNot Nothing AndAlso hitInfo.InRowCell AndAlso hitInfo.RowHandle >= 0 AndAlso hitInfo.RowHandle < .Rows_Count _
					AndAlso (hitInfo.Column.FieldName = "Multiplier" Or hitInfo.Column.FieldName = "MinOrderDays")
				' A cell counts as new when either its row or its column differs from the last one
				' seen. The row is recorded on every move, but the column only when a tip is
				' shown.
				bIsNewCell = Not (hitInfo.RowHandle = _iLastToolTipRow)
				If Not bIsNewCell AndAlso hitInfo.Column IsNot Nothing Then
					bIsNewCell = hitInfo.Column.FieldName <> _sLastTooltipCol
				End If
				_iLastToolTipRow = hitInfo.RowHandle
			End With

			bShowTip = False
			Select Case True
				Case bIsOnTipCell And bIsNewCell And _bToolTipDisplayed
					_ttpLastUpdated.Hide(grdProducts)
					bShowTip = True
				' If the pointer stays on the same tip cell, nothing happens, so the tip is not
				' hidden and re-shown on every mouse move.
				Case bIsOnTipCell And _bToolTipDisplayed
				Case bIsOnTipCell And Not _bToolTipDisplayed
					bShowTip = True
				Case Not bIsOnTipCell And _bToolTipDisplayed
					_ttpLastUpdated.Hide(grdProducts)
					_bToolTipDisplayed = False
				Case Else
					_ttpLastUpdated.Hide(grdProducts)
			End Select

			If bShowTip Then
				Dim cellInfo As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridCellInfo
				cellInfo = CType(gdvProducts.GetViewInfo, DevExpress.XtraGrid.Views.Grid.ViewInfo.GridViewInfo).GetGridCellInfo(hitInfo)
				If hitInfo IsNot Nothing Then
					' The tip is placed 10 pixels in from the cell's left edge, on its bottom
					' edge. For example, a cell at X=100, Y=40 and 20 high puts the tip at (110,
					' 59).
					iX = cellInfo.Bounds.X + 10
					iY = cellInfo.Bounds.Y + cellInfo.Bounds.Height - 1
				End If

				If hitInfo.Column.FieldName = "Multiplier" Then
					sMessage = _sMultiplierMessage
				Else
					sMessage = _sMinOrderMessage
				End If
				' The tip stays up for 10000 ms, which is 10 seconds, unless the pointer leaves
				' the cell first.
				_ttpLastUpdated.Show(sMessage, grdProducts, New Point(iX, iY), 10000)
				_bToolTipDisplayed = True
				_sLastTooltipCol = hitInfo.Column.FieldName
			End If

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

#Region "ProductCode"
	Private Sub ProductCode_ValueChanged()
		Try
			Dim sCode As String = ""
			Dim dvProduct As DataView
			dvProduct = CType(grdProducts.DataSource, DataView)

			sCode = gdvProducts.GetFocusedRowCellValue("ProductCode").ToString

			With dvProduct(grdProducts.CurrentRowIndex)
				' The old ID is cleared before any check. An edited or emptied code therefore
				' never keeps the ID of the previous product.
				.Item("ProductID") = 0
				.Item("ProductDesc") = ""
				' A row holds either a product or a product group, never both. If the group is
				' already set, the typed code is blanked and no lookup runs.
				If Val(.Item("ProductGroupID").ToString) > 0 Then
					_typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_5", MsgBoxStyle.Exclamation)
					.Item("ProductCode") = ""
					Exit Sub
				End If
			End With

			If sCode.Trim = "" Then Exit Sub

			LoadProductDets(False)

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub


	Private Sub LoadProductDets(bAlwaysBrowse As Boolean)

		Try

			Dim dvProduct As DataView
			dvProduct = CType(grdProducts.DataSource, DataView)

			' This conflict check is repeated here because the browse key calls this method
			' directly, without going through ProductCode_ValueChanged.
			If Val(dvProduct(grdProducts.CurrentRowIndex)("ProductGroupID").ToString) > 0 Then
				_typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_5", MsgBoxStyle.Exclamation)
				dvProduct(grdProducts.CurrentRowIndex)("ProductCode") = ""
				Exit Sub
			End If

			_txtBrowseBox.Text = gdvProducts.GetFocusedRowCellValue("ProductCode").ToString
			_txtBrowseBox.ParamName = ""
			_txtBrowseBox.MenuName = "mnuIMS_Product_Listbox"
			_txtBrowseBox.DetailsObject = New clsProduct
			_txtBrowseBox.SearchField1Value = ""
			_txtBrowseBox.SearchField2Value = ""

			_txtBrowseBox.LookupCode(bAlwaysBrowse)

			If _txtBrowseBox.ID > 0 Then
				Dim typProd As LANTAVIA.Entities.cls_Product
				typProd = clsProduct.GetProduct(_typConnection, _txtBrowseBox.ID, False, True)

				With dvProduct(grdProducts.CurrentRowIndex)
					.Item("ProductID") = _txtBrowseBox.ID
					.Item("ProductCode") = _txtBrowseBox.Code
					.Item("ProductDesc") = _txtBrowseBox.Description
					' Picking a product also sets the row's unit to that product's sales unit,
					' replacing any unit entered earlier.
					.Item("UOMID") = typProd.Sales_UOMID
					.Item("UOMCode") = clsParamVar.GetValue(_typConnection, "UNIT_OF_MEASURE", LANTAVIA.Enums.ReturnTypes.Code, typProd.Sales_UOMID,
																								LANTAVIA.Enums.ReturnTypes.Description, False, False)
					' The open editor is updated so that it shows the resolved code, not the text
					' that was typed.
					If gdvProducts.ActiveEditor IsNot Nothing Then
						gdvProducts.ActiveEditor.Text = _txtBrowseBox.Code
					End If
					' The separate product and product group boxes are emptied once a grid row has
					' been resolved.
					txtProduct.Text = ""
					txtProductGroup.Text = ""
				End With
			End If

			grdProducts.RefreshDataSource()

			AddNewProductLine()

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub
#End Region

#Region "ProductGroupCode"

	Private Sub ProductGroupCode_ValueChanged()
		Try
			Dim sCode As String = ""
			Dim dvProduct As DataView
			dvProduct = CType(grdProducts.DataSource, DataView)

			sCode = gdvProducts.GetFocusedRowCellValue("ProductGroupCode").ToString

			With dvProduct(grdProducts.CurrentRowIndex)
				.Item("ProductGroupID") = 0
				.Item("ProductGroupDesc") = ""
				If Val(.Item("ProductID").ToString) > 0 Then
					_typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_5", MsgBoxStyle.Exclamation)
					.Item("ProductGroupCode") = ""
					Exit Sub
				End If
			End With

			If sCode.Trim = "" Then Exit Sub

			LoadProductGroupDets(False)

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub


	Private Sub LoadProductGroupDets(bAlwaysBrowse As Boolean)

		Try

			Dim dvProduct As DataView
			dvProduct = CType(grdProducts.DataSource, DataView)

			If Val(dvProduct(grdProducts.CurrentRowIndex)("ProductID").ToString) > 0 Then
				_typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_5", MsgBoxStyle.Exclamation)
				dvProduct(grdProducts.CurrentRowIndex)("ProductGroupCode") = ""
				Exit Sub
			End If

			_txtBrowseBox.Text = gdvProducts.GetFocusedRowCellValue("ProductGroupCode").ToString
			' Product groups are looked up as parameter values rather than through a menu list, so
			' the menu and details object are cleared.
			_txtBrowseBox.ParamName = "PRODUCT_GROUP"
			_txtBrowseBox.MenuName = ""
			_txtBrowseBox.DetailsObject = Nothing
			_txtBrowseBox.SearchField1Value = ""
			_txtBrowseBox.SearchField2Value = ""

			_txtBrowseBox.LookupCode(bAlwaysBrowse)

			If _txtBrowseBox.ID > 0 Then
				With dvProduct(grdProducts.CurrentRowIndex)
					.Item("ProductGroupID") = _txtBrowseBox.ID
					.Item("ProductGroupCode") = _txtBrowseBox.Code
					.Item("ProductGroupDesc") = _txtBrowseBox.Description
					If gdvProducts.ActiveEditor IsNot Nothing Then
						gdvProducts.ActiveEditor.Text = _txtBrowseBox.Code
					End If
					txtProduct.Text = ""
					txtProductGroup.Text = ""
				End With
			End If

			grdProducts.RefreshDataSource()

			AddNewProductLine()

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try

	End Sub

#End Region

#Region "UOM"
	Private Sub UOM_ValueChanged()
		Try

			Dim dvProduct As DataView
			Dim sCode As String
			dvProduct = CType(grdProducts.DataSource, DataView)

			sCode = gdvProducts.GetFocusedRowCellValue("UOMCode").ToString
			dvProduct(grdProducts.CurrentRowIndex)("UOMID") = 0

			' An emptied unit code leaves UOMID at 0, and no lookup is run.
			If sCode.Trim = "" Then Exit Sub

			LoadUOMDets(False)

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub LoadUOMDets(bAlwaysBrowse As Boolean)

		Try

			Dim dvProduct As DataView
			dvProduct = CType(grdProducts.DataSource, DataView)

			Dim lProductID As Long
			Dim lProductGroupID As Long
			Dim lProductStyleID As Long

			lProductID = CType(dvProduct(grdProducts.CurrentRowIndex)("ProductID"), Long)
			lProductGroupID = CType(dvProduct(grdProducts.CurrentRowIndex)("ProductGroupID"), Long)
			lProductStyleID = CType(dvProduct(grdProducts.CurrentRowIndex)("ProductStyleID"), Long)
			' The unit lookup only runs when the row already has a product or product group ID.
			' Otherwise the row is left as it is.
			If lProductID = 0 And lProductGroupID = 0 Then Exit Sub

			_txtBrowseBox.Text = gdvProducts.GetFocusedRowCellValue("UOMCode").ToString
			_txtBrowseBox.ParamName = ""

			' The list is chosen by precedence: a product wins over a style, and a style wins over
			' a group. The product list filters by SearchCondition, while the style and group
			' lists pass the ID in SearchField1 with -1 in SearchField2.
			If lProductID > 0 Then
				_txtBrowseBox.MenuName = "mnuProductUOM_Listbox"
				_txtBrowseBox.SearchCondition("ProductID") = lProductID
				_txtBrowseBox.SearchField1Value = ""
				_txtBrowseBox.SearchField2Value = ""
			Else
				If lProductStyleID > 0 Then
					_txtBrowseBox.MenuName = "mnuProductStyleUOM_Listbox"
					_txtBrowseBox.SearchField1Value = CStr(lProductStyleID)
					_txtBrowseBox.SearchField2Value = CStr(-1)
				Else
					_txtBrowseBox.MenuName = "mnuProductGroupUOM_Listbox"
					_txtBrowseBox.SearchField1Value = CStr(lProductGroupID)
					_txtBrowseBox.SearchField2Value = CStr(-1)
				End If
			End If

			_txtBrowseBox.DetailsObject = Nothing

			_txtBrowseBox.LookupCode(bAlwaysBrowse)

			If _txtBrowseBox.ID > 0 Then
				With dvProduct(grdProducts.CurrentRowIndex)
					' A product row's lookup lists that product's own units, so the unit ID comes
					' from NumericValue there; the style and group lists return the unit ID as the
					' ID.
					If lProductID > 0 Then .Item("UOMID") = _txtBrowseBox.NumericValue Else .Item("UOMID") = _txtBrowseBox.ID
					.Item("UOMCode") = _txtBrowseBox.Code
					If gdvProducts.ActiveEditor IsNot Nothing Then
						gdvProducts.ActiveEditor.Text = _txtBrowseBox.Code
					End If
				End With
			End If
			grdProducts.RefreshDataSource()

			AddNewProductLine()

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try

	End Sub
#End Region


#Region " Product Style Code "

	Private Sub ProductStyleCode_ValueChanged()
		Try
			Dim sCode As String = ""
			Dim dvProduct As DataView
			dvProduct = CType(grdProducts.DataSource, DataView)

			sCode = gdvProducts.GetFocusedRowCellValue("ProductStyleCode").ToString

			With dvProduct(grdProducts.CurrentRowIndex)
				.Item("ProductStyleID") = 0
				.Item("ProductStyleDesc") = ""
				' A style can only be entered on a row that has neither a product nor a product
				' group.
				If Val(.Item("ProductGroupID").ToString) > 0 Or Val(.Item("ProductID").ToString) > 0 Then
					_typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_12", MsgBoxStyle.Exclamation)
					.Item("ProductStyleCode") = ""
					Exit Sub
				End If
			End With

			If sCode.Trim = "" Then Exit Sub

			LoadProductStyleDets(False)

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

#End Region


#End Region
End Class
