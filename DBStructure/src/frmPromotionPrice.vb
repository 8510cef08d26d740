' Edits one promotion price: its header, who qualifies (customers or creditors), which products
' qualify, what the promotion gives, and four line grids for products, alternative products,
' customers and customer exclusions. A code picked in txtCode loads the record and its lines
' through the business classes; ShowPromotionPrice then pushes the values into the controls, and
' LoadGrids builds a DataTable for each grid. Grid edits flow from the CellValueChanged and
' ProcessGridKey handlers into lookup methods that share the one hidden _txtBrowseBox and write
' IDs, codes and descriptions back into the focused row. Saving runs ValidateForm, then
' SaveFormToClass, then the duplicate checks, then an insert or update, and ends with ClearForm.
' The _bIsLoading flag is shared by every handler to ignore events raised by the form's own
' writes, and _eMode set to view blocks new grid lines and keeps fields read-only.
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

	''' <summary>
	''' Shared re-entry guard. The constructor, ShowPromotionPrice and the grid key and cell
	''' handlers set it while they write to controls or cells, and the event handlers return at once
	''' while it is True, so a programmatic change never starts a second lookup or resets fields.
	''' </summary>
	Private _bIsLoading As Boolean
	''' <summary>
	''' Form opening mode. When it is view, no blank grid lines are added, the cell and key handlers
	''' return early, and the radio and check handlers keep their fields read-only.
	''' </summary>
	Private _eMode As LANTAVIA.Enums.enumFormOpeningMode
	''' <summary>
	''' One tooltip for the whole products grid, created in InitialiseForm and shown or hidden only
	''' by gdvProducts_MouseMove.
	''' </summary>
	Private _ttpLastUpdated As ToolTip
	''' <summary>
	''' A lookup box that is never placed on the form. Every grid lookup and LookupCodeDesc reuse
	''' it, so callers set the lookup properties they need before each call, because the box keeps
	''' whatever the previous lookup left in it.
	''' </summary>
	Private _txtBrowseBox As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
	''' <summary>
	''' Row handle and column under the pointer at the last mouse move. MouseMove compares them with
	''' the current cell to decide whether the pointer has reached a new cell.
	''' </summary>
	Private _iLastToolTipRow As Integer
	Private _sLastTooltipCol As String
	''' <summary>
	''' True from the moment a tip is shown until the pointer leaves the tip cells; it lets
	''' MouseMove avoid showing the same tip again on every move.
	''' </summary>
	Private _bToolTipDisplayed As Boolean
	''' <summary>
	''' Text for the tip over Multiplier cells; MinOrderDays cells use _sMinOrderMessage below.
	''' </summary>
	Private _sMultiplierMessage As String
	Private _sMinOrderMessage As String

	''' <summary>
	''' Connection context passed to every business class call; its chlHandler shows messages and
	''' reports errors in each Catch block of this form.
	''' </summary>
	Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

	''' <summary>
	''' The connection is stored before InitializeComponent, because handlers raised while the
	''' designer code runs report their errors through _typConnection.
	''' </summary>
	Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
		MyBase.New()

		_typConnection = typConnection

		' The designer's property settings raise change events; the handlers wait for the form set-up.
		_bIsLoading = True
		' This call is required by the Windows Form Designer.
		InitializeComponent()

		' InitialiseForm ends in ClearForm and so in ShowPromotionPrice, which sets _bIsLoading
		' back to False; the form therefore leaves construction with the flag cleared.
		InitialiseForm()

	End Sub

	''' <summary>
	''' Resolves the delivery run code of the focused exclusion row through _txtBrowseBox and writes
	''' the ID and code back. bAlwaysBrowse is passed straight to LookupCode: the browse key passes
	''' True, a typed code False. It is reached from CustExclDeliveryRunCode_ValueChanged and from
	''' grdCustomers_ProcessGridKey.
	''' </summary>
	Private Sub LoadCustExclDeliveryRunDets(bAlwaysBrowse As Boolean)
		Try

			Dim dvCustExcl As DataView
			' BindLinesGrid always binds a DataView, and CurrentRowIndex indexes that view, so
			' each access below reads and writes the focused row.
			dvCustExcl = CType(grdCustExclusions.DataSource, DataView)

			' This is repeated here because the browse key path reaches this method without
			' passing the checks in the ValueChanged handler.
			If Val(dvCustExcl(grdCustExclusions.CurrentRowIndex)("CustomerID").ToString) > 0 Or Val(dvCustExcl(grdCustExclusions.CurrentRowIndex)("CustomerGroupID").ToString) > 0 Then
				_typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", MsgBoxStyle.Exclamation)
				dvCustExcl(grdCustExclusions.CurrentRowIndex)("DeliveryRunCode") = ""
				Exit Sub
			End If

			' Text for the lookup is taken from the focused cell; a row created by NewLinesTable
			' holds "" rather than a null here.
			_txtBrowseBox.Text = gdvCustExclusions.GetFocusedRowCellValue("DeliveryRunCode").ToString
			' An empty ParamName makes the lookup use the delivery run menu list with
			' clsDeliveryRun as its details object.
			_txtBrowseBox.ParamName = ""
			_txtBrowseBox.MenuName = "mnudeliveryrun_Listbox"
			_txtBrowseBox.DetailsObject = New clsDeliveryRun
			_txtBrowseBox.LookupCode(bAlwaysBrowse)

			' An ID above 0 means the lookup found a record. Otherwise the row keeps the typed
			' text with the ID left as it was.
			If _txtBrowseBox.ID > 0 Then
				With dvCustExcl(grdCustExclusions.CurrentRowIndex)
					.Item("DeliveryRunID") = _txtBrowseBox.ID
					.Item("DeliveryRunCode") = _txtBrowseBox.Code
					' The open cell editor still shows the typed text, so it is overwritten with
					' the resolved code.
					If gdvCustExclusions.ActiveEditor IsNot Nothing Then
						gdvCustExclusions.ActiveEditor.Text = _txtBrowseBox.Code
					End If
				End With
			End If

			' The rows were written straight into the DataView, so the grid is refreshed to redraw
			' them.
			grdCustExclusions.RefreshDataSource()

			' Once this row has an ID, a new blank trailing row is added for the next entry.
			AddNewExcludeCustLine()

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Runs from gdvCustExclusions_CellValueChanged with _bIsLoading already True, so its own cell
	''' writes do not call it again. It clears the old delivery run, rejects the code when the row
	''' holds another kind, then calls the lookup.
	''' </summary>
	Private Sub CustExclDeliveryRunCode_ValueChanged()
		Try
			Dim sCode As String = ""
			Dim dvCustExcl As DataView
			dvCustExcl = CType(grdCustExclusions.DataSource, DataView)

			' The typed code is read before any cell in the row is rewritten.
			sCode = gdvCustExclusions.GetFocusedRowCellValue("DeliveryRunCode").ToString

			With dvCustExcl(grdCustExclusions.CurrentRowIndex)
				' The previous delivery run ID is dropped first, so an edited or emptied code
				' never keeps the old run.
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

			' The lookup repeats the conflict check; here it has already passed.
			LoadCustExclDeliveryRunDets(False)

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Same pattern as the delivery run method, for a customer group code typed in the exclusions
	''' grid. Only a customer blocks the group here; a delivery run already set is caught by
	''' LoadCustExclCustomerGroupDets before its lookup runs.
	''' </summary>
	Private Sub CustExclCustomerGroupCode_ValueChanged()
		Try
			Dim sCode As String = ""
			Dim dvCustExcl As DataView
			dvCustExcl = CType(grdCustExclusions.DataSource, DataView)

			sCode = gdvCustExclusions.GetFocusedRowCellValue("CustomerGroupCode").ToString

			With dvCustExcl(grdCustExclusions.CurrentRowIndex)
				' ID and description are cleared before the checks, so a rejected or emptied code
				' leaves no stale group on the row.
				.Item("CustomerGroupID") = 0
				.Item("CustomerGroupDesc") = ""
				' A customer group is rejected when the row already has a customer.
				If Val(.Item("CustomerID").ToString) > 0 Then
					_typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", MsgBoxStyle.Exclamation)
					.Item("CustomerGroupCode") = ""
					Exit Sub
				End If
			End With

			' An empty code ends here, leaving the group cleared and no lookup run.
			If sCode.Trim = "" Then Exit Sub

			LoadCustExclCustomerGroupDets(False)

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Looks up the customer group for the focused exclusion row. It checks both other kinds first
	''' because the browse key calls it directly.
	''' </summary>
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
			' Customer groups are parameter values, so the lookup goes by ParamName with no menu
			' and no details object; the search fields are emptied so values left by an earlier
			' unit lookup do not filter this one.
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
					' Unlike delivery runs, the group row has a description column, so the
					' description is stored as well.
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

	''' <summary>
	''' Keeps one blank trailing row in the exclusions grid. A row counts as filled only by an ID
	''' above 0, so a typed but unresolved code does not add another row: for example, a last row
	''' with code text but all three IDs 0 adds nothing.
	''' </summary>
	Private Sub AddNewExcludeCustLine()
		Try

			Dim dvCustExcl As DataView
			Dim bIsNewLineNeeded As Boolean

			' The grid has no data source until LoadGrids has bound it.
			If grdCustExclusions.DataSource Is Nothing Then Exit Sub
			dvCustExcl = CType(grdCustExclusions.DataSource, DataView)

			If _eMode = LANTAVIA.Enums.enumFormOpeningMode.View Then Exit Sub

			' An empty view, for example right after txtCustomer_ID_Changed cleared the rows,
			' always gets one blank row.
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
				' NewRow takes the column defaults set by NewLinesTable: 0 for the ID columns and
				' "" for text.
				dvCustExcl.Table.Rows.Add(dvCustExcl.Table.NewRow())
			End If

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

#Region "Product Prices Grid"
	''' <summary>
	''' Keeps one blank trailing row in the products grid. It is called by LoadGrids and after every
	''' product, group and unit lookup.
	''' </summary>
	Private Sub AddNewProductLine()

		Try

			Dim dvProduct As DataView
			Dim bIsNewLineNeeded As Boolean

			' CType of Nothing gives Nothing, so casting before the null check below does not
			' throw.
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

	''' <summary>
	''' The browse key on a lookup column opens the matching lookup with bAlwaysBrowse True. Nothing
	''' happens in view mode, while loading, or when the view cannot be edited.
	''' </summary>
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
				' The key is marked handled before the column is checked, so it is consumed even
				' on a column with no lookup.
				e.Handled = True

				' The focused column picks the lookup; each Load method repeats its own conflict
				' checks because this path skips the ValueChanged methods.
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

	''' <summary>
	''' Dispatches an edited lookup cell to its ValueChanged method. It does nothing while loading,
	''' in view mode or before the grid is bound.
	''' </summary>
	Private Sub gdvProducts_CellValueChanged(
	ByVal sender As Object, ByVal e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs) Handles gdvProducts.CellValueChanged
		Try
			If _bIsLoading Or _eMode = LANTAVIA.Enums.enumFormOpeningMode.View Or grdProducts.DataSource Is Nothing Then Exit Sub

			' Every handler below writes cells in the focused row. The flag stops those writes
			' from firing this event again.
			_bIsLoading = True

			' Only the four code columns are handled; edits to Quantity, Multiplier and
			' MinOrderDays stay in the DataView as typed and are read at save time.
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
			' A read-only view keeps the normal editor colour.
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

	''' <summary>
	''' Shows a help tip over Multiplier and MinOrderDays cells. Each move decides between showing a
	''' new tip, keeping the current one, or hiding it, using the last row, last column and
	''' displayed flag kept in the form's fields.
	''' </summary>
	Private Sub gdvProducts_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles gdvProducts.MouseMove
		Try
			Dim iX As Integer = 0
			Dim iY As Integer = 0
			Dim sMessage As String = ""
			Dim bIsOnTipCell, bIsNewCell As Boolean
			' Hit information for the pointer position, given in the grid's own coordinates by the
			' mouse event.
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
				' Column is Nothing when the pointer is not over a column, and then only the row
				' decides.
				If Not bIsNewCell AndAlso hitInfo.Column IsNot Nothing Then
					bIsNewCell = hitInfo.Column.FieldName <> _sLastTooltipCol
				End If
				_iLastToolTipRow = hitInfo.RowHandle
			End With

			bShowTip = False
			' Select Case True takes the first case that holds, so the order matters: moving from
			' row 2 to row 3 of Multiplier with a tip shown matches the first case and re-shows
			' the tip, while staying on row 2 matches the second and does nothing.
			Select Case True
				Case bIsOnTipCell And bIsNewCell And _bToolTipDisplayed
					_ttpLastUpdated.Hide(grdProducts)
					bShowTip = True
				' If the pointer stays on the same tip cell, nothing happens, so the tip is not
				' hidden and re-shown on every mouse move.
				Case bIsOnTipCell And _bToolTipDisplayed
				Case bIsOnTipCell And Not _bToolTipDisplayed
					bShowTip = True
				' Leaving the tip cells hides the tip and clears the flag, so the next tip cell
				' shows a fresh one.
				Case Not bIsOnTipCell And _bToolTipDisplayed
					_ttpLastUpdated.Hide(grdProducts)
					_bToolTipDisplayed = False
				' Neither on a tip cell nor with a tip displayed; Hide is still called.
				Case Else
					_ttpLastUpdated.Hide(grdProducts)
			End Select

			If bShowTip Then
				Dim cellInfo As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridCellInfo
				' The cell's drawn bounds are needed to place the tip under the cell.
				cellInfo = CType(gdvProducts.GetViewInfo, DevExpress.XtraGrid.Views.Grid.ViewInfo.GridViewInfo).GetGridCellInfo(hitInfo)
				If hitInfo IsNot Nothing Then
					' The tip is placed 10 pixels in from the cell's left edge, on its bottom
					' edge. For example, a cell at X=100, Y=40 and 20 high puts the tip at (110,
					' 59).
					iX = cellInfo.Bounds.X + 10
					iY = cellInfo.Bounds.Y + cellInfo.Bounds.Height - 1
				End If

				' bIsOnTipCell admits only two columns, so any other field name here is
				' MinOrderDays.
				If hitInfo.Column.FieldName = "Multiplier" Then
					sMessage = _sMultiplierMessage
				Else
					sMessage = _sMinOrderMessage
				End If
				' The tip stays up for 10000 ms, which is 10 seconds, unless the pointer leaves
				' the cell first.
				_ttpLastUpdated.Show(sMessage, grdProducts, New Point(iX, iY), 10000)
				_bToolTipDisplayed = True
				' The column is recorded only when a tip is shown, which is why bIsNewCell
				' compares it only in that state.
				_sLastTooltipCol = hitInfo.Column.FieldName
			End If

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

#Region "ProductCode"
	''' <summary>
	''' Called from gdvProducts_CellValueChanged with _bIsLoading True, after the ProductCode cell
	''' changed.
	''' </summary>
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

			' An emptied code stops here: the row keeps ProductID 0 and no description, and no
			' trailing row is added.
			If sCode.Trim = "" Then Exit Sub

			LoadProductDets(False)

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub


	''' <summary>
	''' Resolves the product code in the focused row, fills ID, code and description, and sets the
	''' row's unit from the product. bAlwaysBrowse is True from the browse key and False for a typed
	''' code.
	''' </summary>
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

			' Products use the product menu list with clsProduct as details object; ParamName and
			' both search fields are emptied so settings from an earlier lookup do not carry over.
			_txtBrowseBox.Text = gdvProducts.GetFocusedRowCellValue("ProductCode").ToString
			_txtBrowseBox.ParamName = ""
			_txtBrowseBox.MenuName = "mnuIMS_Product_Listbox"
			_txtBrowseBox.DetailsObject = New clsProduct
			_txtBrowseBox.SearchField1Value = ""
			_txtBrowseBox.SearchField2Value = ""

			_txtBrowseBox.LookupCode(bAlwaysBrowse)

			If _txtBrowseBox.ID > 0 Then
				Dim typProd As LANTAVIA.Entities.cls_Product
				' The product record is read only to take its sales unit for the row.
				typProd = clsProduct.GetProduct(_typConnection, _txtBrowseBox.ID, False, True)

				With dvProduct(grdProducts.CurrentRowIndex)
					.Item("ProductID") = _txtBrowseBox.ID
					.Item("ProductCode") = _txtBrowseBox.Code
					.Item("ProductDesc") = _txtBrowseBox.Description
					' Picking a product also sets the row's unit to that product's sales unit,
					' replacing any unit entered earlier.
					.Item("UOMID") = typProd.Sales_UOMID
					' The UOMCode cell is filled by clsParamVar.GetValue from the UNIT_OF_MEASURE
					' parameter for the product's sales unit.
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

			' The row was written straight into the DataView, so the grid is redrawn.
			grdProducts.RefreshDataSource()

			' A resolved product fills the last row, so a new blank row follows.
			AddNewProductLine()

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub
#End Region

#Region "ProductGroupCode"

	''' <summary>
	''' Same steps as ProductCode_ValueChanged for a product group code: the old group is cleared, a
	''' row that already has a product rejects the group, and a non-empty code is looked up.
	''' </summary>
	Private Sub ProductGroupCode_ValueChanged()
		Try
			Dim sCode As String = ""
			Dim dvProduct As DataView
			dvProduct = CType(grdProducts.DataSource, DataView)

			sCode = gdvProducts.GetFocusedRowCellValue("ProductGroupCode").ToString

			With dvProduct(grdProducts.CurrentRowIndex)
				.Item("ProductGroupID") = 0
				.Item("ProductGroupDesc") = ""
				' For example, a row with ProductID 42 and a group code typed in gets message
				' frmPromotionPrice_5 and the group code blanked again.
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


	''' <summary>
	''' Looks up the product group for the focused row and writes its ID, code and description.
	''' </summary>
	Private Sub LoadProductGroupDets(bAlwaysBrowse As Boolean)

		Try

			Dim dvProduct As DataView
			dvProduct = CType(grdProducts.DataSource, DataView)

			' Repeated here because the browse key reaches this method without
			' ProductGroupCode_ValueChanged.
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

			' No group found leaves the row with ProductGroupID 0, as cleared before.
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
	''' <summary>
	''' A unit code sits beside the product, group or style of a row, so there is no conflict check
	''' here; the old unit is cleared and a non-empty code looked up.
	''' </summary>
	Private Sub UOM_ValueChanged()
		Try

			Dim dvProduct As DataView
			Dim sCode As String
			dvProduct = CType(grdProducts.DataSource, DataView)

			sCode = gdvProducts.GetFocusedRowCellValue("UOMCode").ToString
			' Clearing first means a changed or unknown code never keeps the previous unit.
			dvProduct(grdProducts.CurrentRowIndex)("UOMID") = 0

			' An emptied unit code leaves UOMID at 0, and no lookup is run.
			If sCode.Trim = "" Then Exit Sub

			LoadUOMDets(False)

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Looks up the unit for the focused row in the unit list of the row's product, style or group,
	''' and stores it.
	''' </summary>
	Private Sub LoadUOMDets(bAlwaysBrowse As Boolean)

		Try

			Dim dvProduct As DataView
			dvProduct = CType(grdProducts.DataSource, DataView)

			Dim lProductID As Long
			Dim lProductGroupID As Long
			Dim lProductStyleID As Long

			' The ID columns default to 0 in NewLinesTable, so even a new row converts to Long
			' here.
			lProductID = CType(dvProduct(grdProducts.CurrentRowIndex)("ProductID"), Long)
			lProductGroupID = CType(dvProduct(grdProducts.CurrentRowIndex)("ProductGroupID"), Long)
			lProductStyleID = CType(dvProduct(grdProducts.CurrentRowIndex)("ProductStyleID"), Long)
			' The unit lookup only runs when the row already has a product, product group or
			' product style ID. Otherwise the row is left as it is.
			If lProductID = 0 And lProductGroupID = 0 And lProductStyleID = 0 Then Exit Sub

			_txtBrowseBox.Text = gdvProducts.GetFocusedRowCellValue("UOMCode").ToString
			_txtBrowseBox.ParamName = ""

			' The list is chosen by precedence: a product wins over a style, and a style wins over
			' a group. The product list filters by SearchCondition, while the style and group
			' lists pass the ID in SearchField1 with -1 in SearchField2.
			If lProductID > 0 Then
				_txtBrowseBox.MenuName = "mnuProductUOM_Listbox"
				' Only the product unit list is filtered through SearchCondition, keyed by
				' ProductID.
				_txtBrowseBox.SearchCondition("ProductID") = lProductID
				_txtBrowseBox.SearchField1Value = ""
				_txtBrowseBox.SearchField2Value = ""
			Else
				' For example, a row with ProductID 0, ProductStyleID 7 and ProductGroupID 3 uses
				' the style list with SearchField1 "7" and SearchField2 "-1"; the group is
				' ignored.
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

			' No details object is used; the chosen menu list alone drives the unit lookup.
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
			' Refreshed even when nothing was found, since the unit ID was already cleared by
			' UOM_ValueChanged.
			grdProducts.RefreshDataSource()

			AddNewProductLine()

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try

	End Sub
#End Region


#Region " Product Style Code "

	''' <summary>
	''' Same steps as the product and group methods for a style code; the style has its own
	''' rejection message frmPromotionPrice_12.
	''' </summary>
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

			' A style code is looked up only when it is non-empty and the row has neither a
			' product nor a group.
			If sCode.Trim = "" Then Exit Sub

			LoadProductStyleDets(False)

		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

#End Region


#End Region
#Region "Form set-up, load, clear and save"

	''' <summary>
	''' The unit IDs of the sales and the alternative supply units. A product's unit list returns
	''' the unit in NumericValue, a group's or style's in the ID, so the boxes' IDs are not used.
	''' </summary>
	Private _lSalesUOMID As Long
	Private _lSupplyAltUOMID As Long
	''' <summary>
	''' Sales promotions name customers, purchase promotions creditors. Kept here because a
	''' control's Visible reads False while its tab page or the form is not shown.
	''' </summary>
	Private _ePriceType As LANTAVIA.Enums.ePromotionPriceType = LANTAVIA.Enums.ePromotionPriceType.SalesOrder

	''' <summary>
	''' Gives the lookups their handler and business classes, and starts an empty promotion.
	''' </summary>
	Private Sub InitialiseForm()
		Try
			_ttpLastUpdated = New ToolTip
			_txtBrowseBox = New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
			' Every lookup box, including the hidden one, reports its messages and errors through
			' the same central handler.
			For Each txtLookup As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced In {_txtBrowseBox, txtCode, txtCustomer, txtCustomerGroup, txtCreditor, txtCreditorGroup, txtProduct, txtProductGroup,
				txtProductStyle, txtSalesUOM, txtWarehouse, txtSupplyAltProduct, txtSupplyAltProdGroup, txtSupplyAltProductStyle, txtSupplyAltUOM, txtSupplier, txtCreditClaim}
				txtLookup.CentralHandler = _typConnection.chlHandler
			Next
			' The code box looks up stored promotions through clsPromotionPrice.
			txtCode.DetailsObject = New clsPromotionPrice
			' A new promotion's code is typed; a stored one is browsed for.
			txtCode.SuppressLookup = True
			' Only these boxes get a business class here; the two unit boxes are set up later by
			' SetUOMLookup for the product, style or group chosen.
			txtCustomer.DetailsObject = New clsDebtor
			txtWarehouse.DetailsObject = New clsWarehouse
			txtCreditor.DetailsObject = New clsCreditor
			txtSupplier.DetailsObject = New clsCreditor
			txtProduct.DetailsObject = New clsProduct
			txtSupplyAltProduct.DetailsObject = New clsProduct
			txtProductStyle.DetailsObject = New clsProductStyle
			txtSupplyAltProductStyle.DetailsObject = New clsProductStyle
			' ClearForm loads a blank promotion, which reaches LoadGrids and the shared browse
			' box, so both objects above must exist first.
			ClearForm()
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' A table for the lines of a grid: the ID columns start at 0, the other columns as given.
	''' </summary>
	Private Function NewLinesTable(ByVal ParamArray sColumns() As String) As DataTable
		' Column types follow the name, and the first matching case wins: "UOMID" ends in ID and
		' becomes Long with 0, "Quantity" becomes Decimal with 0, and "UOMCode" becomes String
		' with "". These defaults are what the ID checks and CLng conversions elsewhere rely on.
		Dim dtbLines As New DataTable("Table")
		For Each sColumn As String In sColumns
			Select Case True
				Case sColumn.EndsWith("ID")
					dtbLines.Columns.Add(sColumn, GetType(Long)).DefaultValue = 0
				Case sColumn = "Multiplier" Or sColumn = "Quantity" Or sColumn = "MinOrderDays"
					dtbLines.Columns.Add(sColumn, GetType(Decimal)).DefaultValue = 0
				Case Else
					dtbLines.Columns.Add(sColumn, GetType(String)).DefaultValue = ""
			End Select
		Next
		Return dtbLines
	End Function

	''' <summary>
	''' Binds a grid to its lines; the ID columns stay hidden.
	''' </summary>
	Private Sub BindLinesGrid(ByVal grdGrid As LANTAVIAGrid.XtraDBGrid, ByVal gdvView As LANTAVIAGrid.XtraDBGridView, ByVal dtbLines As DataTable)
		' Each grid is bound to a new DataView of its table, which is why every grid method casts
		' DataSource to DataView.
		grdGrid.DataSource = New DataView(dtbLines)
		For Each dtcColumn As DataColumn In dtbLines.Columns
			' Only columns whose name ends in ID are hidden; codes and descriptions stay visible.
			If dtcColumn.ColumnName.EndsWith("ID") Then clsCommonFunctions.HideColumn(gdvView, dtcColumn.ColumnName, _typConnection)
		Next
	End Sub

	''' <summary>
	''' The code and description of record lID, looked up as the lookup box of the form would.
	''' </summary>
	Private Sub LookupCodeDesc(ByVal sParamName As String, ByVal objDetails As AdvancedTextBox.iGetDetails, ByVal lID As Long, ByRef sCode As String, ByRef sDescription As String)
		' For an ID of 0 or less, both outputs stay "" and the browse box is not touched.
		sCode = ""
		sDescription = ""
		If lID <= 0 Then Exit Sub
		_txtBrowseBox.ParamName = sParamName
		_txtBrowseBox.MenuName = ""
		_txtBrowseBox.DetailsObject = objDetails
		' PopulateDetails fills the hidden box from the ID without showing any list; its code and
		' description are read back straight after.
		_txtBrowseBox.PopulateDetails(lID)
		sCode = _txtBrowseBox.Code
		sDescription = _txtBrowseBox.Description
	End Sub

	''' <summary>
	''' Fills the four grids from the promotion's lines, each with a blank line for the next entry.
	''' </summary>
	Private Sub LoadGrids(ByVal typPromotionPrice As LANTAVIA.Entities.cls_PromotionPrice)
		' Builds all four grid tables from the promotion's line lists, binds them, and then adds
		' the blank trailing rows.
		Dim sCode As String = ""
		Dim sDesc As String = ""
		Dim dtbProducts As DataTable = NewLinesTable("ProductID", "ProductCode", "ProductDesc", "ProductGroupID", "ProductGroupCode", "ProductGroupDesc", "ProductStyleID", "ProductStyleCode", "ProductStyleDesc", "UOMID", "UOMCode", "Quantity", "Multiplier", "MinOrderDays")
		For Each typLine As LANTAVIA.Entities.cls_PromotionPriceProduct In typPromotionPrice.Products
			Dim drwLine As DataRow = dtbProducts.NewRow
			drwLine("ProductID") = typLine.ProductID
			' Each line runs up to four lookups; an ID of 0 gives an empty code and description.
			LookupCodeDesc("", New clsProduct, typLine.ProductID, sCode, sDesc) : drwLine("ProductCode") = sCode : drwLine("ProductDesc") = sDesc
			drwLine("ProductGroupID") = typLine.ProductGroupID
			LookupCodeDesc("PRODUCT_GROUP", Nothing, typLine.ProductGroupID, sCode, sDesc) : drwLine("ProductGroupCode") = sCode : drwLine("ProductGroupDesc") = sDesc
			drwLine("ProductStyleID") = typLine.ProductStyleID
			LookupCodeDesc("", New clsProductStyle, typLine.ProductStyleID, sCode, sDesc) : drwLine("ProductStyleCode") = sCode : drwLine("ProductStyleDesc") = sDesc
			drwLine("UOMID") = typLine.UOMID
			' The unit column has no description, so only its code is kept.
			LookupCodeDesc("UNIT_OF_MEASURE", Nothing, typLine.UOMID, sCode, sDesc) : drwLine("UOMCode") = sCode
			drwLine("Quantity") = typLine.Quantity
			drwLine("Multiplier") = typLine.Multiplier
			drwLine("MinOrderDays") = typLine.MinOrderDays
			dtbProducts.Rows.Add(drwLine)
		Next
		BindLinesGrid(grdProducts, gdvProducts, dtbProducts)

		' Clone copies the columns of the products table but none of its rows.
		Dim dtbAltProducts As DataTable = dtbProducts.Clone
		For Each typLine As LANTAVIA.Entities.cls_PromotionPriceAltProduct In typPromotionPrice.AltProducts
			Dim drwLine As DataRow = dtbAltProducts.NewRow
			drwLine("ProductID") = typLine.ProductID
			LookupCodeDesc("", New clsProduct, typLine.ProductID, sCode, sDesc) : drwLine("ProductCode") = sCode : drwLine("ProductDesc") = sDesc
			drwLine("ProductGroupID") = typLine.ProductGroupID
			LookupCodeDesc("PRODUCT_GROUP", Nothing, typLine.ProductGroupID, sCode, sDesc) : drwLine("ProductGroupCode") = sCode : drwLine("ProductGroupDesc") = sDesc
			drwLine("ProductStyleID") = typLine.ProductStyleID
			LookupCodeDesc("", New clsProductStyle, typLine.ProductStyleID, sCode, sDesc) : drwLine("ProductStyleCode") = sCode : drwLine("ProductStyleDesc") = sDesc
			drwLine("UOMID") = typLine.UOMID
			LookupCodeDesc("UNIT_OF_MEASURE", Nothing, typLine.UOMID, sCode, sDesc) : drwLine("UOMCode") = sCode
			dtbAltProducts.Rows.Add(drwLine)
		Next
		' The three numeric columns are removed only after the rows are added; the alternative
		' lines never use them.
		dtbAltProducts.Columns.Remove("Quantity")
		dtbAltProducts.Columns.Remove("Multiplier")
		dtbAltProducts.Columns.Remove("MinOrderDays")
		BindLinesGrid(grdDiscountProducts, gdvDiscountProducts, dtbAltProducts)

		' Customers and exclusions share one schema; delivery runs have a code but no description
		' column.
		Dim dtbCustomers As DataTable = NewLinesTable("CustomerID", "CustomerCode", "CustomerDesc", "CustomerGroupID", "CustomerGroupCode", "CustomerGroupDesc", "DeliveryRunID", "DeliveryRunCode")
		Dim dtbExclusions As DataTable = dtbCustomers.Clone
		For Each typLine As LANTAVIA.Entities.cls_PromotionPriceCustomer In typPromotionPrice.Customers
			AddCustomerLine(dtbCustomers, typLine.CustomerID, typLine.CustomerGroupID, typLine.DeliveryRunID)
		Next
		For Each typLine As LANTAVIA.Entities.cls_PromotionPriceCustExclusion In typPromotionPrice.CustExclusions
			AddCustomerLine(dtbExclusions, typLine.CustomerID, typLine.CustomerGroupID, typLine.DeliveryRunID)
		Next
		BindLinesGrid(grdCustomers, gdvCustomers, dtbCustomers)
		BindLinesGrid(grdCustExclusions, gdvCustExclusions, dtbExclusions)

		' The blank rows are added only after binding, since each AddNew method exits while its
		' grid has no data source.
		AddNewProductLine()
		AddNewAltProductLine()
		AddNewCustomerLine()
		AddNewExcludeCustLine()
	End Sub

	''' <summary>
	''' Adds one customer line with codes and descriptions looked up from its IDs. Used for both the
	''' customers and the exclusions table, which share columns.
	''' </summary>
	Private Sub AddCustomerLine(ByVal dtbLines As DataTable, ByVal lCustomerID As Long, ByVal lCustomerGroupID As Long, ByVal lDeliveryRunID As Long)
		Dim sCode As String = ""
		Dim sDesc As String = ""
		Dim drwLine As DataRow = dtbLines.NewRow
		drwLine("CustomerID") = lCustomerID
		LookupCodeDesc("", New clsDebtor, lCustomerID, sCode, sDesc) : drwLine("CustomerCode") = sCode : drwLine("CustomerDesc") = sDesc
		drwLine("CustomerGroupID") = lCustomerGroupID
		LookupCodeDesc("CUSTOMER_GROUP", Nothing, lCustomerGroupID, sCode, sDesc) : drwLine("CustomerGroupCode") = sCode : drwLine("CustomerGroupDesc") = sDesc
		drwLine("DeliveryRunID") = lDeliveryRunID
		' There is no DeliveryRunDesc column, so the run's description is dropped.
		LookupCodeDesc("", New clsDeliveryRun, lDeliveryRunID, sCode, sDesc) : drwLine("DeliveryRunCode") = sCode
		dtbLines.Rows.Add(drwLine)
	End Sub

	''' <summary>
	''' Shows a promotion (a blank one for a new entry) with its lines.
	''' </summary>
	Private Sub ShowPromotionPrice(ByVal typPromotionPrice As LANTAVIA.Entities.cls_PromotionPrice)
		' Writes every field of the promotion into the controls with _bIsLoading held True, then
		' clears the flag and calls the radio and check handlers so that the editable fields match
		' the record.
		Try
			_bIsLoading = True
			With typPromotionPrice
				txtDescription.Text = .Description
				' A new promotion (ID 0) starts on today's date for both dates.
				dtpEffectiveDate.Value = If(.ID > 0, .EffectiveDate, Today)
				dtpEndDate.Value = If(.ID > 0, .EndDate, Today)
				chkActive.Checked = (.Active = LANTAVIA.Enums.YesNoType.Yes)
				lblLastUpdatedDate.Text = If(.ID > 0, _typConnection.mlpProcessor.FormatDate(.LastUpdated, "DATE_AndTime"), "")

				' Customer or, for a purchase promotion, creditor
				_ePriceType = .PriceType
				pnlCreditorSelection.Visible = (_ePriceType = LANTAVIA.Enums.ePromotionPriceType.PurchaseOrder)
				pnlCustomerSelection.Visible = (_ePriceType = LANTAVIA.Enums.ePromotionPriceType.SalesOrder)
				clsCommonFunctions.SetRadioButtonValue(rdoMultiCustomer, .MultipleCustomersFlag = LANTAVIA.Enums.YesNoType.Yes, _typConnection)
				clsCommonFunctions.SetRadioButtonValue(rdoCustomerGroup, .CustomerGroupID > 0, _typConnection)
				' The single-customer radio is the fallback: for example, CustomerGroupID 5 with
				' the multiple flag No checks the group radio and not this one.
				clsCommonFunctions.SetRadioButtonValue(rdoCustomer, .CustomerGroupID = 0 And .MultipleCustomersFlag <> LANTAVIA.Enums.YesNoType.Yes, _typConnection)
				' An unset ID passes -1, the value the form uses everywhere to empty a lookup box.
				txtCustomer.PopulateDetails(If(.CustomerID > 0, .CustomerID, -1))
				txtCustomerGroup.PopulateDetails(If(.CustomerGroupID > 0, .CustomerGroupID, -1))
				clsCommonFunctions.SetRadioButtonValue(rdoCreditorGroup, .CreditorGroupID > 0, _typConnection)
				clsCommonFunctions.SetRadioButtonValue(rdoCreditor, .CreditorGroupID = 0, _typConnection)
				txtCreditor.PopulateDetails(If(.CreditorID > 0, .CreditorID, -1))
				txtCreditorGroup.PopulateDetails(If(.CreditorGroupID > 0, .CreditorGroupID, -1))

				' Qualifying products
				clsCommonFunctions.SetRadioButtonValue(rdoMultiple, .MultipleProductsFlag = LANTAVIA.Enums.YesNoType.Yes, _typConnection)
				clsCommonFunctions.SetRadioButtonValue(rdoProductGroup, .ProductGroupID > 0, _typConnection)
				clsCommonFunctions.SetRadioButtonValue(rdoProductStyle, .ProductStyleID > 0, _typConnection)
				' rdoProduct is derived from the other three radios, so those must be set before
				' this line.
				clsCommonFunctions.SetRadioButtonValue(rdoProduct, Not (rdoMultiple.Checked Or rdoProductGroup.Checked Or rdoProductStyle.Checked), _typConnection)
				clsCommonFunctions.SetRadioButtonValue(rdoAllProducts, .AllProductsFlag = LANTAVIA.Enums.YesNoType.Yes, _typConnection)
				clsCommonFunctions.SetRadioButtonValue(rdoAnyProducts, .AllProductsFlag <> LANTAVIA.Enums.YesNoType.Yes, _typConnection)
				txtProduct.PopulateDetails(If(.ProductID > 0, .ProductID, -1))
				txtProductGroup.PopulateDetails(If(.ProductGroupID > 0, .ProductGroupID, -1))
				txtProductStyle.PopulateDetails(If(.ProductStyleID > 0, .ProductStyleID, -1))
				' The unit box is pointed at the right list before its code is set.
				SetUOMLookup(txtSalesUOM, .ProductID, .ProductGroupID, .ProductStyleID)
				' The unit ID is kept in the field and not read back from the box, because the
				' unit lists return it in different places.
				_lSalesUOMID = .UOMID
				txtSalesUOM.Code = clsParamVar.GetValue(_typConnection, "UNIT_OF_MEASURE", LANTAVIA.Enums.ReturnTypes.ID, .UOMID, LANTAVIA.Enums.ReturnTypes.Code, False, False)
				' A new record shows an empty quantity rather than 0.
				txtSalesQty.Text = If(.ID > 0, .Qty.ToString, "")
				chkLimitRepeats.Checked = (.LimitRepeatFlag <> 0)
				' The repeat limit is shown only when repeats are limited.
				txtRepeatLimit.Text = If(.LimitRepeatFlag <> 0, .MaxRepeats.ToString, "")
				chkRestrictWarehouse.Checked = (.WarehouseID > 0)
				txtWarehouse.PopulateDetails(If(.WarehouseID > 0, .WarehouseID, -1))

				' Discount
				clsCommonFunctions.SetRadioButtonValue(rdoSupplyFree, .PromotionTypeID = LANTAVIA.Enums.ePromotionType.SupplyFree, _typConnection)
				clsCommonFunctions.SetRadioButtonValue(rdoSupplyAlt, .PromotionTypeID = LANTAVIA.Enums.ePromotionType.SupplyAltProduct, _typConnection)
				' Discount is the fallback kind when neither free nor alternative supply is
				' stored.
				clsCommonFunctions.SetRadioButtonValue(rdoDiscount, Not (rdoSupplyFree.Checked Or rdoSupplyAlt.Checked), _typConnection)
				txtFreeQty.Text = If(.FreeQty <> 0, .FreeQty.ToString, "")
				txtDiscount.Text = If(.Discount <> 0, .Discount.ToString, "")
				clsCommonFunctions.SetRadioButtonValue(rdoPercentage, .IsPercentageDiscount = LANTAVIA.Enums.YesNoType.Yes, _typConnection)
				clsCommonFunctions.SetRadioButtonValue(rdoAmount, .IsPercentageDiscount <> LANTAVIA.Enums.YesNoType.Yes, _typConnection)
				clsCommonFunctions.SetRadioButtonValue(rdoMultiSupply, .MultipleAltProductsFlag = LANTAVIA.Enums.YesNoType.Yes, _typConnection)
				clsCommonFunctions.SetRadioButtonValue(rdoSupplyAltProdGroup, .SupplyAltProdGroupID > 0, _typConnection)
				clsCommonFunctions.SetRadioButtonValue(rdoSupplyAltProductStyle, .SupplyAltProductStyleID > 0, _typConnection)
				clsCommonFunctions.SetRadioButtonValue(rdoSupplyAltProduct, Not (rdoMultiSupply.Checked Or rdoSupplyAltProdGroup.Checked Or rdoSupplyAltProductStyle.Checked), _typConnection)
				txtSupplyAltProduct.PopulateDetails(If(.SupplyAltProductID > 0, .SupplyAltProductID, -1))
				txtSupplyAltProdGroup.PopulateDetails(If(.SupplyAltProdGroupID > 0, .SupplyAltProdGroupID, -1))
				txtSupplyAltProductStyle.PopulateDetails(If(.SupplyAltProductStyleID > 0, .SupplyAltProductStyleID, -1))
				SetUOMLookup(txtSupplyAltUOM, .SupplyAltProductID, .SupplyAltProdGroupID, .SupplyAltProductStyleID)
				_lSupplyAltUOMID = .SupplyAltUOMID
				txtSupplyAltUOM.Code = clsParamVar.GetValue(_typConnection, "UNIT_OF_MEASURE", LANTAVIA.Enums.ReturnTypes.ID, .SupplyAltUOMID, LANTAVIA.Enums.ReturnTypes.Code, False, False)
				txtSupplyAltQty.Text = If(.SupplyAltQty <> 0, .SupplyAltQty.ToString, "")
				' Discount per unit is chosen when a unit discount is stored or several
				' alternative products are used; for example, SupplyAltDiscount 0 with the
				' multiple flag No selects price per unit.
				clsCommonFunctions.SetRadioButtonValue(rdoDiscountPerUOM, .SupplyAltDiscount <> 0 Or .MultipleAltProductsFlag = LANTAVIA.Enums.YesNoType.Yes, _typConnection)
				clsCommonFunctions.SetRadioButtonValue(rdoPricePerUOM, Not rdoDiscountPerUOM.Checked, _typConnection)
				txtSupplyAltPrice.Text = If(.SupplyAltPrice <> 0, .SupplyAltPrice.ToString, "")
				txtDiscountPer.Text = If(.SupplyAltDiscount <> 0, .SupplyAltDiscount.ToString, "")
				clsCommonFunctions.SetRadioButtonValue(rdoSupplyAltPercentage, .SupplyAltDiscountPercFlag = LANTAVIA.Enums.YesNoType.Yes, _typConnection)
				clsCommonFunctions.SetRadioButtonValue(rdoSupplyAltAmount, .SupplyAltDiscountPercFlag <> LANTAVIA.Enums.YesNoType.Yes, _typConnection)
				chkSupplierInitiated.Checked = (.SupplierInitiatedFlag = LANTAVIA.Enums.YesNoType.Yes)
				txtSupplier.PopulateDetails(If(.SupplierID > 0, .SupplierID, -1))
				txtCreditClaim.PopulateDetails(If(.SupplierCreditClaimID > 0, .SupplierCreditClaimID, -1))
			End With
			' The grids are loaded while the flag is still set, so the lookups made for their
			' codes raise no grid events.
			LoadGrids(typPromotionPrice)
			' Cleared before the handler calls below, because each of them returns at once while
			' the flag is True.
			_bIsLoading = False
			' The radio and check handlers set which fields are open for the record shown.
			rdoCustomer_CheckedChanged(Nothing, EventArgs.Empty)
			rdoProduct_CheckedChanged(Nothing, EventArgs.Empty)
			rdoDiscount_CheckedChanged(Nothing, EventArgs.Empty)
			rdoSupplyAltProduct_CheckedChanged(Nothing, EventArgs.Empty)
			rdoCreditor_CheckedChanged(Nothing, EventArgs.Empty)
			chkLimitRepeats_CheckedChanged(Nothing, EventArgs.Empty)
			chkRestrictWarehouse_CheckedChanged(Nothing, EventArgs.Empty)
			chkSupplierInitiated_CheckedChanged(Nothing, EventArgs.Empty)
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		' Cleared again outside the Try, so an error partway through does not leave every handler
		' disabled.
		_bIsLoading = False
	End Sub

	''' <summary>
	''' Points a unit box at the units of the product, else of the style, else of the group (as
	''' the grid lines do).
	''' </summary>
	''' <summary>
	''' Sets up the unit box for the chosen product, style or group and shows the sales unit that a
	''' product or style brings (lUOMID is set before the box shows it, so the box's own change wins).
	''' </summary>
	Private Sub ShowSalesUOM(ByVal txtUOM As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced, ByVal lProductID As Long, ByVal lProductGroupID As Long, ByVal lProductStyleID As Long, ByRef lUOMID As Long)
		SetUOMLookup(txtUOM, lProductID, lProductGroupID, lProductStyleID)
		' Reset first, so with only a group chosen the unit ID stays 0; a group brings no default
		' unit.
		lUOMID = 0
		If lProductID > 0 Then
			lUOMID = clsProduct.GetProduct(_typConnection, lProductID, False, True).Sales_UOMID
		ElseIf lProductStyleID > 0 Then
			' A style brings its own sales unit, read through clsProductStyle.
			lUOMID = clsProductStyle.GetProductStyleSalesUOM(lProductStyleID, _typConnection)
		End If
		txtUOM.Code = clsParamVar.GetValue(_typConnection, "UNIT_OF_MEASURE", LANTAVIA.Enums.ReturnTypes.ID, lUOMID, LANTAVIA.Enums.ReturnTypes.Code, False, False)
	End Sub

	''' <summary>
	''' Uses the same precedence as LoadUOMDets for grid rows: product, then style, then group.
	''' </summary>
	Private Sub SetUOMLookup(ByVal txtUOM As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced, ByVal lProductID As Long, ByVal lProductGroupID As Long, ByVal lProductStyleID As Long)
		txtUOM.ParamName = ""
		txtUOM.DetailsObject = Nothing
		If lProductID > 0 Then
			txtUOM.MenuName = "mnuProductUOM_Listbox"
			' Only the product list is filtered by SearchCondition; style and group pass their ID
			' in SearchField1 with -1 in SearchField2.
			txtUOM.SearchCondition("ProductID") = lProductID
			txtUOM.SearchField1Value = ""
			txtUOM.SearchField2Value = ""
		ElseIf lProductStyleID > 0 Then
			txtUOM.MenuName = "mnuProductStyleUOM_Listbox"
			txtUOM.SearchField1Value = CStr(lProductStyleID)
			txtUOM.SearchField2Value = CStr(-1)
		Else
			txtUOM.MenuName = "mnuProductGroupUOM_Listbox"
			txtUOM.SearchField1Value = CStr(lProductGroupID)
			txtUOM.SearchField2Value = CStr(-1)
		End If
	End Sub

	''' <summary>
	''' Empties the code box and shows a blank promotion of the current price type, so the panels
	''' stay as they are.
	''' </summary>
	Private Sub ClearForm()
		Try
			txtCode.PopulateDetails(-1)
			txtCode.Text = ""
			' The code box is editable unless the form is in view mode.
			clsCommonFunctions.ChangeReadonlyTextbox(CType(txtCode, LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox), _eMode = LANTAVIA.Enums.enumFormOpeningMode.VIEW, _typConnection)
			ShowPromotionPrice(New LANTAVIA.Entities.cls_PromotionPrice With {.PriceType = _ePriceType})
			' The form returns to the qualifying tab after clearing.
			tabDetails.SelectedTabPage = tabQualifying
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Checks the header fields in order and stops at the first failure with a message; it returns
	''' False as well when an error is caught.
	''' </summary>
	Private Function ValidateForm() As Boolean
		Try
			If txtCode.Text.Trim = "" Then
				_typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, lblCode.Text)
				Return False
			End If
			If txtDescription.Text.Trim = "" Then
				_typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, lblDescription.Text)
				Return False
			End If
			' Only the date parts are compared, so an end date equal to the effective date passes,
			' and one a day earlier is refused.
			If dtpEndDate.Value.Date < dtpEffectiveDate.Value.Date Then
				_typConnection.chlHandler.MLMsg_Handler("stdInvalidRange", MsgBoxStyle.Exclamation, lblEndDate.Text)
				Return False
			End If
			' Blank number boxes pass; SaveFormToClass then reads them through Val, which gives 0.
			For Each txtNumber As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox In {txtSalesQty, txtRepeatLimit, txtFreeQty, txtDiscount, txtSupplyAltQty, txtSupplyAltPrice, txtDiscountPer}
				If txtNumber.Text.Trim <> "" And Not IsNumeric(txtNumber.Text) Then
					_typConnection.chlHandler.MLMsg_Handler("stdNumberInvalid", MsgBoxStyle.Exclamation, txtNumber.Text)
					txtNumber.Focus()
					Return False
				End If
			Next
			' A supplier-initiated promotion needs a supplier chosen.
			If chkSupplierInitiated.Checked And txtSupplier.ID <= 0 Then
				_typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, lblSupplier.Text)
				Return False
			End If
			Return True
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return False
	End Function

	''' <summary>
	''' Converts a check state to the Yes or No value stored on the entity.
	''' </summary>
	Private Function YesNo(ByVal bValue As Boolean) As LANTAVIA.Enums.YesNoType
		Return If(bValue, LANTAVIA.Enums.YesNoType.Yes, LANTAVIA.Enums.YesNoType.No)
	End Function

	''' <summary>
	''' Builds the entity from the controls. Values of a radio choice that is not checked are saved
	''' as 0, so a field left filled under an unchosen option is never stored.
	''' </summary>
	Private Function SaveFormToClass() As LANTAVIA.Entities.cls_PromotionPrice
		Dim typPromotionPrice As New LANTAVIA.Entities.cls_PromotionPrice
		With typPromotionPrice
			' A new promotion has txtCode.ID 0, which later makes SavePromotionPrice insert rather
			' than update.
			.ID = txtCode.ID
			.Code = txtCode.Text.Trim
			.Description = txtDescription.Text.Trim
			.EffectiveDate = dtpEffectiveDate.Value.Date
			.EndDate = dtpEndDate.Value.Date
			.Active = YesNo(chkActive.Checked)
			.PriceType = _ePriceType
			' Customer fields are saved for sales promotions, creditor fields for purchase ones;
			' the other side keeps the entity's defaults.
			If _ePriceType = LANTAVIA.Enums.ePromotionPriceType.SalesOrder Then
				.CustomerID = If(rdoCustomer.Checked, txtCustomer.ID, 0)
				.CustomerGroupID = If(rdoCustomerGroup.Checked, txtCustomerGroup.ID, 0)
				.MultipleCustomersFlag = YesNo(rdoMultiCustomer.Checked)
			Else
				.CreditorID = If(rdoCreditor.Checked, txtCreditor.ID, 0)
				.CreditorGroupID = If(rdoCreditorGroup.Checked, txtCreditorGroup.ID, 0)
			End If
			.ProductID = If(rdoProduct.Checked, txtProduct.ID, 0)
			.ProductGroupID = If(rdoProductGroup.Checked, txtProductGroup.ID, 0)
			.ProductStyleID = If(rdoProductStyle.Checked, txtProductStyle.ID, 0)
			.MultipleProductsFlag = YesNo(rdoMultiple.Checked)
			' "All products" can only be Yes together with multiple products.
			.AllProductsFlag = YesNo(rdoMultiple.Checked And rdoAllProducts.Checked)
			' An empty unit box saves unit 0 even if a unit ID is still remembered.
			.UOMID = If(txtSalesUOM.Text.Trim = "", 0, _lSalesUOMID)
			.Qty = Val(txtSalesQty.Text)
			.LimitRepeatFlag = If(chkLimitRepeats.Checked, 1, 0)
			' The repeat limit is kept only when repeats are limited, as a whole number from Val.
			.MaxRepeats = If(chkLimitRepeats.Checked, CInt(Val(txtRepeatLimit.Text)), 0)
			.WarehouseID = If(chkRestrictWarehouse.Checked, txtWarehouse.ID, 0)
			' Select Case True takes the first checked radio; discount is the fallback.
			Select Case True
				Case rdoSupplyFree.Checked : .PromotionTypeID = LANTAVIA.Enums.ePromotionType.SupplyFree
				Case rdoSupplyAlt.Checked : .PromotionTypeID = LANTAVIA.Enums.ePromotionType.SupplyAltProduct
				Case Else : .PromotionTypeID = LANTAVIA.Enums.ePromotionType.Discount
			End Select
			.FreeQty = If(rdoSupplyFree.Checked, Val(txtFreeQty.Text), 0)
			.Discount = If(rdoDiscount.Checked, Val(txtDiscount.Text), 0)
			.IsPercentageDiscount = YesNo(rdoDiscount.Checked And rdoPercentage.Checked)
			' The alternative-supply fields are filled only for that promotion kind.
			If rdoSupplyAlt.Checked Then
				.SupplyAltProductID = If(rdoSupplyAltProduct.Checked, txtSupplyAltProduct.ID, 0)
				.SupplyAltProdGroupID = If(rdoSupplyAltProdGroup.Checked, txtSupplyAltProdGroup.ID, 0)
				.SupplyAltProductStyleID = If(rdoSupplyAltProductStyle.Checked, txtSupplyAltProductStyle.ID, 0)
				.MultipleAltProductsFlag = YesNo(rdoMultiSupply.Checked)
				' With several alternative products no single unit is saved.
				.SupplyAltUOMID = If(rdoMultiSupply.Checked Or txtSupplyAltUOM.Text.Trim = "", 0, _lSupplyAltUOMID)
				.SupplyAltQty = Val(txtSupplyAltQty.Text)
				.SupplyAltPrice = If(rdoPricePerUOM.Checked, Val(txtSupplyAltPrice.Text), 0)
				.SupplyAltDiscount = If(rdoDiscountPerUOM.Checked, Val(txtDiscountPer.Text), 0)
				.SupplyAltDiscountPercFlag = YesNo(rdoSupplyAltPercentage.Checked)
			End If
			.SupplierInitiatedFlag = YesNo(chkSupplierInitiated.Checked)
			.SupplierID = If(chkSupplierInitiated.Checked, txtSupplier.ID, 0)
			.SupplierCreditClaimID = If(chkSupplierInitiated.Checked, txtCreditClaim.ID, 0)

			' Only lines that name something are saved; the trailing blank line is not.
			If rdoMultiple.Checked Then
				For Each drvLine As DataRowView In CType(grdProducts.DataSource, DataView)
					If Val(drvLine("ProductID").ToString) > 0 Or Val(drvLine("ProductGroupID").ToString) > 0 Or Val(drvLine("ProductStyleID").ToString) > 0 Then
						' The ID and numeric cells hold their column defaults when empty, so the
						' conversions here do not meet empty values.
						.Products.Add(New LANTAVIA.Entities.cls_PromotionPriceProduct With {.ProductID = CLng(drvLine("ProductID")), .ProductGroupID = CLng(drvLine("ProductGroupID")), .ProductStyleID = CLng(drvLine("ProductStyleID")),
							.UOMID = CLng(drvLine("UOMID")), .Quantity = CDec(drvLine("Quantity")), .Multiplier = CDec(drvLine("Multiplier")), .MinOrderDays = CInt(drvLine("MinOrderDays"))})
					End If
				Next
			End If
			If rdoSupplyAlt.Checked And rdoMultiSupply.Checked Then
				For Each drvLine As DataRowView In CType(grdDiscountProducts.DataSource, DataView)
					If Val(drvLine("ProductID").ToString) > 0 Or Val(drvLine("ProductGroupID").ToString) > 0 Or Val(drvLine("ProductStyleID").ToString) > 0 Then
						.AltProducts.Add(New LANTAVIA.Entities.cls_PromotionPriceAltProduct With {.ProductID = CLng(drvLine("ProductID")), .ProductGroupID = CLng(drvLine("ProductGroupID")), .ProductStyleID = CLng(drvLine("ProductStyleID")), .UOMID = CLng(drvLine("UOMID"))})
					End If
				Next
			End If
			' Customer lines are saved only for a sales promotion with several customers.
			If rdoMultiCustomer.Checked And _ePriceType = LANTAVIA.Enums.ePromotionPriceType.SalesOrder Then
				For Each drvLine As DataRowView In CType(grdCustomers.DataSource, DataView)
					If Val(drvLine("CustomerID").ToString) > 0 Or Val(drvLine("CustomerGroupID").ToString) > 0 Or Val(drvLine("DeliveryRunID").ToString) > 0 Then
						.Customers.Add(New LANTAVIA.Entities.cls_PromotionPriceCustomer With {.CustomerID = CLng(drvLine("CustomerID")), .CustomerGroupID = CLng(drvLine("CustomerGroupID")), .DeliveryRunID = CLng(drvLine("DeliveryRunID"))})
					End If
				Next
			End If
			' Exclusion lines are saved whenever the sales promotion is not for one customer.
			If Not rdoCustomer.Checked And _ePriceType = LANTAVIA.Enums.ePromotionPriceType.SalesOrder Then
				For Each drvLine As DataRowView In CType(grdCustExclusions.DataSource, DataView)
					If Val(drvLine("CustomerID").ToString) > 0 Or Val(drvLine("CustomerGroupID").ToString) > 0 Or Val(drvLine("DeliveryRunID").ToString) > 0 Then
						.CustExclusions.Add(New LANTAVIA.Entities.cls_PromotionPriceCustExclusion With {.CustomerID = CLng(drvLine("CustomerID")), .CustomerGroupID = CLng(drvLine("CustomerGroupID")), .DeliveryRunID = CLng(drvLine("DeliveryRunID"))})
					End If
				Next
			End If
		End With
		Return typPromotionPrice
	End Function

	''' <summary>
	''' Saves through clsPromotionPrice after the checks: a code used by another promotion, or an
	''' active promotion of the same kind over the same dates, is refused.
	''' </summary>
	Private Sub SavePromotionPrice()
		' Stops at the first failed check, and clears the form only after a successful save.
		Try
			If Not ValidateForm() Then Exit Sub
			' Closing the cell editors writes any value still being typed into the grids before
			' their lines are read.
			gdvProducts.CloseEditor()
			gdvCustomers.CloseEditor()
			gdvCustExclusions.CloseEditor()
			gdvDiscountProducts.CloseEditor()
			Dim typPromotionPrice As LANTAVIA.Entities.cls_PromotionPrice = SaveFormToClass()
			' The code check takes the promotion's own ID, so a stored record keeps its own code.
			If clsPromotionPrice.DoesPromotionCodeExist(typPromotionPrice.Code, typPromotionPrice.ID, _typConnection) Then
				_typConnection.chlHandler.MLMsg_Handler("stdInvalidDuplicate", MsgBoxStyle.Exclamation, typPromotionPrice.Code)
				Exit Sub
			End If
			Dim typClashingRecord As LANTAVIA.Entities.cls_PromotionPrice = Nothing
			' The date clash check runs only for an active promotion and returns the clashing
			' record to name it in the message.
			If typPromotionPrice.Active = LANTAVIA.Enums.YesNoType.Yes AndAlso clsPromotionPrice.DoesRecordExist(typPromotionPrice, typClashingRecord, _typConnection) Then
				_typConnection.chlHandler.MLMsg_Handler("stdInvalidDuplicate", MsgBoxStyle.Exclamation, typClashingRecord.Code)
				Exit Sub
			End If

			Dim bSaved As Boolean
			' ID above 0 updates the stored record; 0 inserts a new one.
			If typPromotionPrice.ID > 0 Then
				bSaved = clsPromotionPrice.UpdatePromotionPrice(typPromotionPrice, _typConnection)
			Else
				bSaved = clsPromotionPrice.InsertPromotionPrice(typPromotionPrice, _typConnection)
			End If
			If bSaved Then
				_typConnection.chlHandler.MLMsg_Handler("stdSaved", MsgBoxStyle.Information)
				' The form is cleared only when the save succeeded; a failed save leaves the entry
				' on screen.
				ClearForm()
			End If
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

#End Region

#Region "Buttons and check boxes"

	Private Sub btnClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClear.Click
		Try
			' Clear resets the form to a blank promotion of the current price type.
			ClearForm()
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub btnExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExit.Click
		Try
			Me.Close()
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
		Try
			SavePromotionPrice()
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Opens the supplier's credit claims listing on the claim of this promotion.
	''' </summary>
	Private Sub btnViewCreditClaim_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnViewCreditClaim.Click
		Try
			txtCreditClaim.LookupCode(True)
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Like every radio and check handler, it waits while loading; ShowPromotionPrice calls it
	''' afterwards.
	''' </summary>
	Private Sub chkLimitRepeats_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkLimitRepeats.CheckedChanged
		Try
			If _bIsLoading Then Exit Sub
			' The limit box is read-only when repeats are not limited or the form is in view mode.
			clsCommonFunctions.ChangeReadonlyTextbox(txtRepeatLimit, Not chkLimitRepeats.Checked Or _eMode = LANTAVIA.Enums.enumFormOpeningMode.VIEW, _typConnection)
			If Not chkLimitRepeats.Checked Then txtRepeatLimit.Text = ""
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub chkRestrictWarehouse_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkRestrictWarehouse.CheckedChanged
		Try
			If _bIsLoading Then Exit Sub
			clsCommonFunctions.ChangeReadonlyAdvTextbox(txtWarehouse, Not chkRestrictWarehouse.Checked Or _eMode = LANTAVIA.Enums.enumFormOpeningMode.VIEW, _typConnection)
			' An unrestricted promotion drops the chosen warehouse, so no stale warehouse stays on
			' screen.
			If Not chkRestrictWarehouse.Checked Then txtWarehouse.PopulateDetails(-1)
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' A promotion the supplier started names the supplier and the credit claim against it.
	''' </summary>
	Private Sub chkSupplierInitiated_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkSupplierInitiated.CheckedChanged
		Try
			If _bIsLoading Then Exit Sub
			' The supplier and credit claim controls are shown and hidden together.
			For Each ctlSupplier As Control In New Control() {lblSupplier, txtSupplier, btnBrowseSupplier, lblCreditClaim, txtCreditClaim, btnViewCreditClaim}
				ctlSupplier.Visible = chkSupplierInitiated.Checked
			Next
			' Unchecking empties both boxes; save also writes 0 for them in that case.
			If Not chkSupplierInitiated.Checked Then
				txtSupplier.PopulateDetails(-1)
				txtCreditClaim.PopulateDetails(-1)
			End If
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

#End Region

#Region "Radio buttons"

	''' <summary>
	''' One handler for both creditor radios: the chosen box is opened and the other emptied.
	''' </summary>
	Private Sub rdoCreditor_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoCreditor.CheckedChanged, rdoCreditorGroup.CheckedChanged
		Try
			If _bIsLoading Then Exit Sub
			Dim bView As Boolean = (_eMode = LANTAVIA.Enums.enumFormOpeningMode.VIEW)
			clsCommonFunctions.ChangeReadonlyAdvTextbox(txtCreditor, Not rdoCreditor.Checked Or bView, _typConnection)
			clsCommonFunctions.ChangeReadonlyAdvTextbox(txtCreditorGroup, Not rdoCreditorGroup.Checked Or bView, _typConnection)
			If Not rdoCreditor.Checked Then txtCreditor.PopulateDetails(-1)
			If Not rdoCreditorGroup.Checked Then txtCreditorGroup.PopulateDetails(-1)
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' One customer, one group or several lines. Exclusions apply to a customer group; the
	''' designer lays them where the lines go.
	''' </summary>
	Private Sub rdoCustomer_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoCustomer.CheckedChanged, rdoCustomerGroup.CheckedChanged, rdoMultiCustomer.CheckedChanged
		' One handler for all three customer radios; each radio's box opens only when it is
		' checked, and unchosen boxes are emptied.
		Try
			If _bIsLoading Then Exit Sub
			Dim bView As Boolean = (_eMode = LANTAVIA.Enums.enumFormOpeningMode.VIEW)
			clsCommonFunctions.ChangeReadonlyAdvTextbox(txtCustomer, Not rdoCustomer.Checked Or bView, _typConnection)
			clsCommonFunctions.ChangeReadonlyAdvTextbox(txtCustomerGroup, Not rdoCustomerGroup.Checked Or bView, _typConnection)
			If Not rdoCustomer.Checked Then txtCustomer.PopulateDetails(-1)
			If Not rdoCustomerGroup.Checked Then txtCustomerGroup.PopulateDetails(-1)
			' Both grids are shown only for sales promotions.
			grpCustomers.Visible = rdoMultiCustomer.Checked And _ePriceType = LANTAVIA.Enums.ePromotionPriceType.SalesOrder
			grpCustExclusions.Visible = rdoCustomerGroup.Checked And _ePriceType = LANTAVIA.Enums.ePromotionPriceType.SalesOrder
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' One product, group or style, or several lines in the grid ("any" or "all" of them).
	''' </summary>
	Private Sub rdoProduct_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoProduct.CheckedChanged, rdoProductGroup.CheckedChanged, rdoProductStyle.CheckedChanged, rdoMultiple.CheckedChanged
		' One handler for the four product radios; only the chosen box is editable, and the grid
		' with its any or all choice is shown for several lines.
		Try
			If _bIsLoading Then Exit Sub
			Dim bView As Boolean = (_eMode = LANTAVIA.Enums.enumFormOpeningMode.VIEW)
			clsCommonFunctions.ChangeReadonlyAdvTextbox(txtProduct, Not rdoProduct.Checked Or bView, _typConnection)
			clsCommonFunctions.ChangeReadonlyAdvTextbox(txtProductGroup, Not rdoProductGroup.Checked Or bView, _typConnection)
			clsCommonFunctions.ChangeReadonlyAdvTextbox(txtProductStyle, Not rdoProductStyle.Checked Or bView, _typConnection)
			If Not rdoProduct.Checked Then txtProduct.PopulateDetails(-1)
			If Not rdoProductGroup.Checked Then txtProductGroup.PopulateDetails(-1)
			If Not rdoProductStyle.Checked Then txtProductStyle.PopulateDetails(-1)
			grpProducts.Visible = rdoMultiple.Checked
			rdoAllProducts.Visible = rdoMultiple.Checked
			rdoAnyProducts.Visible = rdoMultiple.Checked
			' Each grid line carries its own unit.
			lblSalesUOM.Visible = Not rdoMultiple.Checked
			txtSalesUOM.Visible = Not rdoMultiple.Checked
			btnBrowseSalesUOM.Visible = Not rdoMultiple.Checked
			' The grid columns and caption follow the current any or all choice each time the grid
			' is shown.
			If rdoMultiple.Checked Then rdoAnyProducts_CheckedChanged(Nothing, EventArgs.Empty)
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' The promotion gives stock free, a discount, or alternative stock; only the chosen kind's
	''' fields are open.
	''' </summary>
	Private Sub rdoDiscount_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoDiscount.CheckedChanged, rdoSupplyFree.CheckedChanged, rdoSupplyAlt.CheckedChanged
		' One handler for the three promotion kinds. Fields of the kinds not chosen become
		' read-only and are emptied.
		Try
			If _bIsLoading Then Exit Sub
			Dim bView As Boolean = (_eMode = LANTAVIA.Enums.enumFormOpeningMode.VIEW)
			clsCommonFunctions.ChangeReadonlyTextbox(txtFreeQty, Not rdoSupplyFree.Checked Or bView, _typConnection)
			clsCommonFunctions.ChangeReadonlyTextbox(txtDiscount, Not rdoDiscount.Checked Or bView, _typConnection)
			' The panels are disabled as a whole rather than field by field.
			pnlDiscountPer.Enabled = rdoDiscount.Checked And Not bView
			pnlAltProductSelection.Enabled = rdoSupplyAlt.Checked And Not bView
			pnlSupplyAltDiscountPer.Enabled = rdoSupplyAlt.Checked And Not bView
			Panel1.Enabled = rdoSupplyAlt.Checked And Not bView
			clsCommonFunctions.ChangeReadonlyAdvTextbox(txtSupplyAltUOM, Not rdoSupplyAlt.Checked Or bView, _typConnection)
			clsCommonFunctions.ChangeReadonlyTextbox(txtSupplyAltQty, Not rdoSupplyAlt.Checked Or bView, _typConnection)
			' Unit price and unit discount boxes open only for alternative supply together with
			' their own radio.
			clsCommonFunctions.ChangeReadonlyTextbox(txtSupplyAltPrice, Not (rdoSupplyAlt.Checked And rdoPricePerUOM.Checked) Or bView, _typConnection)
			clsCommonFunctions.ChangeReadonlyTextbox(txtDiscountPer, Not (rdoSupplyAlt.Checked And rdoDiscountPerUOM.Checked) Or bView, _typConnection)
			If Not rdoSupplyFree.Checked Then txtFreeQty.Text = ""
			If Not rdoDiscount.Checked Then txtDiscount.Text = ""
			If rdoSupplyAlt.Checked Then
				' For alternative supply, the product, group and style boxes are set up by their
				' own handler.
				rdoSupplyAltProduct_CheckedChanged(Nothing, EventArgs.Empty)
			Else
				' Otherwise every alternative lookup box is locked and emptied, along with the
				' three number boxes.
				For Each txtAlt As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced In {txtSupplyAltProduct, txtSupplyAltProdGroup, txtSupplyAltProductStyle, txtSupplyAltUOM}
					clsCommonFunctions.ChangeReadonlyAdvTextbox(txtAlt, True, _typConnection)
					txtAlt.PopulateDetails(-1)
				Next
				txtSupplyAltQty.Text = ""
				txtSupplyAltPrice.Text = ""
				txtDiscountPer.Text = ""
			End If
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' The alternative stock is one product, group or style; several lines are handled by
	''' rdoMultiSupply_CheckedChanged.
	''' </summary>
	Private Sub rdoSupplyAltProduct_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoSupplyAltProduct.CheckedChanged, rdoSupplyAltProdGroup.CheckedChanged, rdoSupplyAltProductStyle.CheckedChanged
		Try
			If _bIsLoading Then Exit Sub
			' A box opens only for alternative supply outside view mode, and only for the checked
			' radio.
			Dim bOpen As Boolean = rdoSupplyAlt.Checked And _eMode <> LANTAVIA.Enums.enumFormOpeningMode.VIEW
			clsCommonFunctions.ChangeReadonlyAdvTextbox(txtSupplyAltProduct, Not (bOpen And rdoSupplyAltProduct.Checked), _typConnection)
			clsCommonFunctions.ChangeReadonlyAdvTextbox(txtSupplyAltProdGroup, Not (bOpen And rdoSupplyAltProdGroup.Checked), _typConnection)
			clsCommonFunctions.ChangeReadonlyAdvTextbox(txtSupplyAltProductStyle, Not (bOpen And rdoSupplyAltProductStyle.Checked), _typConnection)
			' Boxes of unchosen radios are emptied, so their IDs are not saved.
			If Not rdoSupplyAltProduct.Checked Then txtSupplyAltProduct.PopulateDetails(-1)
			If Not rdoSupplyAltProdGroup.Checked Then txtSupplyAltProdGroup.PopulateDetails(-1)
			If Not rdoSupplyAltProductStyle.Checked Then txtSupplyAltProductStyle.PopulateDetails(-1)
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

#End Region

#Region "Lookups"

	''' <summary>
	''' Another code loads that promotion; a new code keeps the entry on screen to be added.
	''' </summary>
	Private Sub txtCode_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCode.ID_Changed
		Try
			' A new code has no ID, so nothing is loaded and the typed entry stays on screen.
			If _bIsLoading Or txtCode.ID <= 0 Then Exit Sub
			' The promotion and each line list are read separately; the customer and exclusion
			' lines come from parameterised queries on PromotionPriceID.
			Dim typPromotionPrice As LANTAVIA.Entities.cls_PromotionPrice = clsPromotionPrice.GetPromotionPrice(txtCode.ID, _typConnection)
			typPromotionPrice.Products = clsPromotionPriceProduct.GetPromotionProducts(txtCode.ID, _typConnection)
			typPromotionPrice.AltProducts = clsPromotionPriceAltProduct.GetPromotionAltProducts(txtCode.ID, _typConnection)
			Dim dvLines As DataView = _typConnection.dbcConnector.GetDataView(clsPromotionPriceCustomer.GetSQL_PromotionPriceCustomer(_typConnection, " WHERE PromotionPriceID = @PromotionPriceID"), New Hashtable From {{"@PromotionPriceID", txtCode.ID}})
			' A missing view gives the range 0 to -1, so the loop does not run; three rows give
			' rows 0 to 2.
			For iRow As Integer = 0 To If(dvLines Is Nothing, 0, dvLines.Count) - 1
				typPromotionPrice.Customers.Add(clsPromotionPriceCustomer.Populate_PromotionPriceCustomer(dvLines, iRow, _typConnection))
			Next
			dvLines = _typConnection.dbcConnector.GetDataView(clsPromotionPriceCustExclusion.GetSQL_PromotionPriceCustExclusion(_typConnection, " WHERE PromotionPriceID = @PromotionPriceID"), New Hashtable From {{"@PromotionPriceID", txtCode.ID}})
			For iRow As Integer = 0 To If(dvLines Is Nothing, 0, dvLines.Count) - 1
				typPromotionPrice.CustExclusions.Add(clsPromotionPriceCustExclusion.Populate_PromotionPriceCustExclusion(dvLines, iRow, _typConnection))
			Next
			' ShowPromotionPrice takes over with the full record and its lines.
			ShowPromotionPrice(typPromotionPrice)
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Runs for both customer and customer group changes, but only a customer clears the
	''' exclusions.
	''' </summary>
	Private Sub txtCustomer_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCustomer.ID_Changed, txtCustomerGroup.ID_Changed
		Try
			If _bIsLoading Then Exit Sub
			' Exclusions only narrow a group; a single customer has none.
			If txtCustomer.ID > 0 AndAlso grdCustExclusions.DataSource IsNot Nothing Then
				' All exclusion rows are removed and one blank row put back.
				CType(grdCustExclusions.DataSource, DataView).Table.Rows.Clear()
				AddNewExcludeCustLine()
			End If
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' The sales unit is chosen among the units of the product, style or group; a product brings
	''' its own sales unit.
	''' </summary>
	Private Sub txtProduct_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtProduct.ID_Changed, txtProductGroup.ID_Changed, txtProductStyle.ID_Changed
		Try
			If _bIsLoading Then Exit Sub
			' The remembered sales unit is passed by reference and replaced with the unit the
			' product or style brings.
			ShowSalesUOM(txtSalesUOM, txtProduct.ID, txtProductGroup.ID, txtProductStyle.ID, _lSalesUOMID)
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub txtSalesUOM_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSalesUOM.ID_Changed
		Try
			If _bIsLoading Then Exit Sub
			' A product list gives the unit in NumericValue, a style or group list in the ID;
			' LoadUOMDets makes the same choice for grid rows.
			_lSalesUOMID = If(txtProduct.ID > 0, CLng(txtSalesUOM.NumericValue), txtSalesUOM.ID)
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub txtSupplyAltProduct_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSupplyAltProduct.ID_Changed, txtSupplyAltProdGroup.ID_Changed, txtSupplyAltProductStyle.ID_Changed
		Try
			If _bIsLoading Then Exit Sub
			' Same as for the sales unit, for the alternative product, group or style.
			ShowSalesUOM(txtSupplyAltUOM, txtSupplyAltProduct.ID, txtSupplyAltProdGroup.ID, txtSupplyAltProductStyle.ID, _lSupplyAltUOMID)
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Private Sub txtSupplyAltUOM_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSupplyAltUOM.ID_Changed
		Try
			If _bIsLoading Then Exit Sub
			_lSupplyAltUOMID = If(txtSupplyAltProduct.ID > 0, CLng(txtSupplyAltUOM.NumericValue), txtSupplyAltUOM.ID)
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

#End Region

#Region "Customers and exclusions grids"

	''' <summary>
	''' Keeps one blank trailing row in the customers grid, as the exclusions and products grids do.
	''' </summary>
	Private Sub AddNewCustomerLine()
		Try
			If grdCustomers.DataSource Is Nothing Then Exit Sub
			If _eMode = LANTAVIA.Enums.enumFormOpeningMode.VIEW Then Exit Sub
			Dim dvCustomers As DataView = CType(grdCustomers.DataSource, DataView)
			If dvCustomers.Count = 0 OrElse CustomerLineIsSet(dvCustomers(dvCustomers.Count - 1)) Then
				dvCustomers.Table.Rows.Add(dvCustomers.Table.NewRow())
			End If
		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' A line counts as filled when any of its three IDs is above 0; a typed but unresolved code
	''' does not count.
	''' </summary>
	Private Function CustomerLineIsSet(ByVal drvLine As DataRowView) As Boolean
		Return Val(drvLine("CustomerID").ToString) > 0 OrElse Val(drvLine("CustomerGroupID").ToString) > 0 OrElse Val(drvLine("DeliveryRunID").ToString) > 0
	End Function

	''' <summary>
	''' A customer line (of the customers or the exclusions grid) names one customer, one group
	''' or one delivery run. The code typed in sField is checked against that and looked up.
	''' </summary>
	Private Sub CustomerLineCode_ValueChanged(ByVal grdGrid As LANTAVIAGrid.XtraDBGrid, ByVal gdvView As LANTAVIAGrid.XtraDBGridView, ByVal sField As String, ByVal bAlwaysBrowse As Boolean)
		Dim dvLines As DataView = CType(grdGrid.DataSource, DataView)
		' The kind comes from the field name: "CustomerGroupCode" gives "CustomerGroup", and the
		' ID and description columns are named from it.
		Dim sKind As String = sField.Replace("Code", "")
		With dvLines(grdGrid.CurrentRowIndex)
			' A browse keeps the current ID, so a browse that finds nothing leaves the row as it
			' was; a typed code clears it first.
			If Not bAlwaysBrowse Then
				.Item(sKind & "ID") = 0
				' Only customers and groups have a description column.
				If .Row.Table.Columns.Contains(sKind & "Desc") Then .Item(sKind & "Desc") = ""
			End If
			' For example, a row with CustomerGroupID 4 and a customer code typed in gets message
			' frmPromotionPrice_2 and the code blanked.
			For Each sOther As String In {"Customer", "CustomerGroup", "DeliveryRun"}
				If sOther <> sKind AndAlso Val(.Item(sOther & "ID").ToString) > 0 Then
					_typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", MsgBoxStyle.Exclamation)
					.Item(sField) = ""
					Exit Sub
				End If
			Next
			' A typed code that is empty ends here; a browse still opens with empty text.
			If Not bAlwaysBrowse And gdvView.GetFocusedRowCellValue(sField).ToString.Trim = "" Then Exit Sub

			_txtBrowseBox.Text = gdvView.GetFocusedRowCellValue(sField).ToString
			_txtBrowseBox.SearchField1Value = ""
			_txtBrowseBox.SearchField2Value = ""
			Select Case sKind
				Case "Customer"
					_txtBrowseBox.ParamName = ""
					_txtBrowseBox.MenuName = "mnuDebtor_Listbox"
					_txtBrowseBox.DetailsObject = New clsDebtor
				Case "CustomerGroup"
					_txtBrowseBox.ParamName = "CUSTOMER_GROUP"
					_txtBrowseBox.MenuName = ""
					_txtBrowseBox.DetailsObject = Nothing
				Case Else
					_txtBrowseBox.ParamName = ""
					_txtBrowseBox.MenuName = "mnudeliveryrun_Listbox"
					_txtBrowseBox.DetailsObject = New clsDeliveryRun
			End Select
			' The method has no Try of its own; both of its callers catch its errors.
			_txtBrowseBox.LookupCode(bAlwaysBrowse)

			If _txtBrowseBox.ID > 0 Then
				.Item(sKind & "ID") = _txtBrowseBox.ID
				.Item(sField) = _txtBrowseBox.Code
				If .Row.Table.Columns.Contains(sKind & "Desc") Then .Item(sKind & "Desc") = _txtBrowseBox.Description
				If gdvView.ActiveEditor IsNot Nothing Then gdvView.ActiveEditor.Text = _txtBrowseBox.Code
			End If
		End With
		grdGrid.RefreshDataSource()
		' The trailing blank row is kept in whichever grid was edited.
		If grdGrid Is grdCustomers Then AddNewCustomerLine() Else AddNewExcludeCustLine()
	End Sub

	''' <summary>
	''' One browse key handler for both customer grids; the sender picks the view.
	''' </summary>
	Private Sub grdCustomers_ProcessGridKey(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles grdCustomers.ProcessGridKey, grdCustExclusions.ProcessGridKey
		Try
			Dim grdGrid As LANTAVIAGrid.XtraDBGrid = CType(sender, LANTAVIAGrid.XtraDBGrid)
			Dim gdvView As LANTAVIAGrid.XtraDBGridView = If(grdGrid Is grdCustomers, gdvCustomers, gdvCustExclusions)
			If _eMode = LANTAVIA.Enums.enumFormOpeningMode.VIEW Or _bIsLoading _
			Or Not gdvView.OptionsBehavior.Editable Or gdvView.OptionsBehavior.ReadOnly Then Exit Sub

			If gcmlFunction.IsBrowseKeyPressed(e) = True Then
				' Held while browsing, so the cells the lookup writes do not start a second one.
				_bIsLoading = True
				e.Handled = True
				' The first matching case wins: the exclusions grid sends group and delivery run
				' codes to their own loaders, and every other code goes to the shared method.
				Select Case True
					Case grdGrid Is grdCustExclusions And gdvView.FocusedColumn.FieldName = "CustomerGroupCode" : LoadCustExclCustomerGroupDets(True)
					Case grdGrid Is grdCustExclusions And gdvView.FocusedColumn.FieldName = "DeliveryRunCode" : LoadCustExclDeliveryRunDets(True)
					Case gdvView.FocusedColumn.FieldName = "CustomerCode", gdvView.FocusedColumn.FieldName = "CustomerGroupCode", gdvView.FocusedColumn.FieldName = "DeliveryRunCode"
						CustomerLineCode_ValueChanged(grdGrid, gdvView, gdvView.FocusedColumn.FieldName, True)
				End Select
				_bIsLoading = False
			End If
		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
		' Reset again outside the Try, so an error does not leave the flag set.
		_bIsLoading = False
	End Sub

	Private Sub gdvCustomers_CellValueChanged(ByVal sender As Object, ByVal e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs) Handles gdvCustomers.CellValueChanged
		Try
			' Same guard as the products grid; the flag stops the lookup's own cell writes from
			' calling it again.
			If _bIsLoading Or _eMode = LANTAVIA.Enums.enumFormOpeningMode.View Or grdCustomers.DataSource Is Nothing Then Exit Sub
			_bIsLoading = True
			Select Case e.Column.FieldName
				Case "CustomerCode", "CustomerGroupCode", "DeliveryRunCode" : CustomerLineCode_ValueChanged(grdCustomers, gdvCustomers, e.Column.FieldName, False)
			End Select
		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
		_bIsLoading = False
	End Sub

	''' <summary>
	''' The group and delivery run codes have their own methods; the customer code takes the
	''' shared one.
	''' </summary>
	Private Sub gdvCustExclusions_CellValueChanged(ByVal sender As Object, ByVal e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs) Handles gdvCustExclusions.CellValueChanged
		Try
			If _bIsLoading Or _eMode = LANTAVIA.Enums.enumFormOpeningMode.View Or grdCustExclusions.DataSource Is Nothing Then Exit Sub
			_bIsLoading = True
			Select Case e.Column.FieldName
				Case "CustomerCode" : CustomerLineCode_ValueChanged(grdCustExclusions, gdvCustExclusions, e.Column.FieldName, False)
				Case "CustomerGroupCode" : CustExclCustomerGroupCode_ValueChanged()
				Case "DeliveryRunCode" : CustExclDeliveryRunCode_ValueChanged()
			End Select
		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
		_bIsLoading = False
	End Sub

	''' <summary>
	''' Colours the lookup columns of both customer grids while they are being edited.
	''' </summary>
	Private Sub gdvCustomers_ShownEditor(ByVal sender As Object, ByVal e As System.EventArgs) Handles gdvCustomers.ShownEditor, gdvCustExclusions.ShownEditor
		Try
			Dim gdvView As LANTAVIAGrid.XtraDBGridView = CType(sender, LANTAVIAGrid.XtraDBGridView)
			If gdvView.OptionsBehavior.ReadOnly Then Exit Sub
			Select Case gdvView.FocusedColumn.FieldName
				Case "CustomerCode", "CustomerGroupCode", "DeliveryRunCode"
					gdvView.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
			End Select
		Catch Ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
		End Try
	End Sub

#End Region
End Class
