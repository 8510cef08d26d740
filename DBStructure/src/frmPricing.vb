' Edits one pricing record: a pricing code, up to twelve table keys chosen for that code, an
' effective date and the values priced at that date, with optional quantity breaks. The pricing
' code sets the layout: LoadPricingCode keeps its variables in _typPricingCodeVars, and SlotUsed
' and the Uses helpers read them to decide which slots and value fields exist. A change of code,
' table key or effective date goes through LoadPricing, which fills _typPricingHeader from the
' database, and then through ShowPricing, which copies that header to the controls. Saving runs
' the other way, through SaveFormToClass and then SavePricing in one transaction, and then clears
' the screen for the next entry. The shared _bIsLoading flag stops control change events from
' reloading while code is filling the controls.
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DevExpress.XtraEditors
Imports ManageParameters
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraEditors.Controls
Imports LANTAVIAGrid
Imports DevExpress.XtraGrid.Columns
Imports System.ComponentModel
Imports LANTAVIA_DX_Controls

Partial Public Class frmPricing
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    ''' <summary>
    ''' Holds the designer-created components, which Dispose releases when the form is disposed.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnlExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents chkActive As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox
    Friend WithEvents lblLastUpdatedDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblLastUpdated As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents btnExit As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents btnSave As LANTAVIA_DX_Controls.LANTAVIA_DX_Button
    Friend WithEvents PanelMain As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel
    Friend WithEvents lblPricingCode As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents lblEffectiveDate As LANTAVIA_DX_Controls.LANTAVIA_DX_Label
    Friend WithEvents txtPricingCode As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced


#Region "Declarations"

    ''' <summary>
    ''' In VIEW mode ShowPricing hides Save as New and RefreshQtyBreakGrid adds no blank break row.
    ''' </summary>
    Private _eMode As enumFormOpeningMode
    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Carries the pricing code's parameter row, and at save time the header, into
    ''' clsPricing.GetSQL_SavePricing.
    ''' </summary>
    Private _typPricing As New cls_Pricing
    Private _bIsLoading As Boolean
    ''' <summary>
    ''' Column positions in the quantity break table. ShowPricing sets them to match the column
    ''' order it builds (from 0, to 1, fixed value 2, per-unit value 3), and RefreshQtyBreakGrid and
    ''' SaveFormToClass read the rows by them.
    ''' </summary>
    Private _iColQty As Integer
    Private _iColFixedValue As Integer
    Private _iColValuePerUnit As Integer
    Private _iColToQty As Integer
    ''' <summary>
    ''' The header being edited. A caller may hand one in through PricingHeader before Load,
    ''' GetPricing fills it in LoadPricing, and ClearForm replaces it with a new one.
    ''' </summary>
    Private _typPricingHeader As New cls_PricingHeader
    ''' <summary>
    ''' A clone taken when a stored pricing is loaded, and Nothing for a new one. SavePricing
    ''' compares the edited header against it to log changes.
    ''' </summary>
    Private _typOrig_PricingHeader As cls_PricingHeader
    Private _ePricingType As enumPricingType
    ''' <summary>
    ''' The pricing code on screen. AssignTablesToHeader writes it back into the header, and
    ''' ValidateForm rejects a value of zero or less.
    ''' </summary>
    Private _lPricingCodeID As Long = 0
    Private _dteOrgEffectiveDate As Date
    ''' <summary>
    ''' The end date as loaded, or Date.MinValue when there is none. dtpEndDate_ValueChanged
    ''' restores it after rejecting an end date that is before the effective date.
    ''' </summary>
    Private _dteOrgEndDate As Date
    Private _typDefaultValueVar As clsDefaultValueVar
    Private _lReviewDate_IntervalID As Long
    Private _iReviewDate_IntervalValue As Integer
    Private _lEndDate_IntervalID As Long
    Private _iEndDate_IntervalValue As Integer
    Private _bPricingCodeHasSubcontractorZone As Boolean = False
    Private _bPricingCodeHasProductAndUOM As Boolean = False
    Private _bPricingCodeHasTotalCubicRange As Boolean = False
    Private _bPricingCodeHasTotalItemRange As Boolean = False
    ''' <summary>
    ''' Slot numbers of the code's product table and unit-of-measure table, 0 when the code has no
    ''' such table. LoadPricingCode sets them, and they are used to filter the unit lookup by the
    ''' chosen product.
    ''' </summary>
    Private _iProductFieldNum As Integer = 0
    Private _iUOMFieldNum As Integer = 0
    ''' <summary>
    ''' A form-owned tooltip, disposed in frmPricing_Disposed.
    ''' </summary>
    Private _ttpLastUpdated As New ToolTip
    ''' <summary>
    ''' RefreshQtyBreakGrid sets the visibility of the grid's QtyTo column from this flag.
    ''' </summary>
    Private _bShowQtyToCol As Boolean = True

#End Region


#Region "Properties"

    Public Property Mode() As enumFormOpeningMode
        Get
            Return _eMode
        End Get
        Set(ByVal Value As enumFormOpeningMode)
            _eMode = Value
        End Set
    End Property

    Public Property PricingType() As enumPricingType
        Get
            Return _ePricingType
        End Get
        Set(ByVal Value As enumPricingType)
            _ePricingType = Value
        End Set
    End Property

    ''' <summary>
    ''' Set before the form loads: a header with PricingCodeID greater than 0 makes Load show that
    ''' record instead of an empty form. The setter stores the object it is given.
    ''' </summary>
    Public Property PricingHeader() As cls_PricingHeader
        Get
            Return _typPricingHeader
        End Get
        Set(ByVal Value As cls_PricingHeader)
            _typPricingHeader = Value
        End Set
    End Property

#End Region


#Region "New"
    ''' <summary>
    ''' Builds the connection variables from the handler, its database and multilingual objects and
    ''' the parameter object. Every later database call, message and error report goes through
    ''' _typConnection.
    ''' </summary>
    Public Sub New(ByVal chlHandler As Handler, ByVal cmlFunction As CommonFunctions, ByVal prmParamObject As clsManageParameters)

        'sets all gcm global variables. Also sets all parameter variables from Param Object
        gcmlFunction = cmlFunction
        _typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParamObject)

        ' The designer's property settings raise change events; the form's handlers wait for Load.
        _bIsLoading = True
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
#End Region

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region "Form Events"

    ''' <summary>
    ''' Opened from the listing with a header the record is shown; otherwise the form starts empty
    ''' for a new pricing.
    ''' </summary>
    Private Sub frmPricing_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' The flag stays True for the whole setup, so change events raised by LoadRecord or
            ' ClearForm do not start their own reloads.
            _bIsLoading = True
            ' The lookup boxes need the central handler before the PopulateDetails calls that
            ' LoadRecord and ClearForm make.
            txtPricingCode.CentralHandler = _typConnection.chlHandler
            txtMaximumQtyType.CentralHandler = _typConnection.chlHandler
            txtSupplier.CentralHandler = _typConnection.chlHandler
            ' There are twelve table slots, found by name through PricingTableBox as
            ' txtPricingTable_1 to txtPricingTable_12.
            For iLine As Integer = 1 To 12
                PricingTableBox(iLine).CentralHandler = _typConnection.chlHandler
            Next
            clsPricingAuditLog.SetGrid(_typConnection, grdPricingAuditLog)
            ' The comments are kept where the SHOW_PRICING_COMMENTS preference is Yes (the listing shows them then).
            lblComments.Visible = clsClientPreferences.GetClientPrefDefaultID("SHOW_PRICING_COMMENTS", _typConnection) = clsYesNoVar.Yes(_typConnection)
            txtComments.Visible = lblComments.Visible
            ' The designer lays Save as New over Save: it stands beside it while a stored pricing is on screen.
            btnSaveAsNew.Left = btnSave.Left - btnSaveAsNew.Width - 6

            If _typPricingHeader.PricingCodeID > 0 Then
                LoadRecord()
            Else
                ' False ignores the Retain boxes, so the first screen starts fully empty.
                ClearForm(False)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' This line is outside the Try, so the flag is cleared even when loading fails.
        _bIsLoading = False
    End Sub

    Private Sub frmPricing_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Try
            _ttpLastUpdated.Dispose()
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

    Private Sub btnClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClear.Click
        Try
            ' True keeps the values of the fields whose Retain box is ticked.
            ClearForm(True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            SavePricing(False)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Saves what is on screen as a new effective date of the pricing; the loaded one stays as it
    ''' was.
    ''' </summary>
    Private Sub btnSaveAsNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSaveAsNew.Click
        Try
            SavePricing(True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnBrowsePricingCode_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBrowsePricingCode.Click
        Try
            txtPricingCode.LookupCode(True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The browse button of each pricing table slot looks the table up in its own box.
    ''' </summary>
    Private Sub btnPricingTable_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPricingTable_1.Click, btnPricingTable_2.Click, btnPricingTable_3.Click, btnPricingTable_4.Click, btnPricingTable_5.Click, btnPricingTable_6.Click, btnPricingTable_7.Click, btnPricingTable_8.Click, btnPricingTable_9.Click, btnPricingTable_10.Click, btnPricingTable_11.Click, btnPricingTable_12.Click
        Try
            ' SlotNumber reads the digits after the last underscore of the button's name; for
            ' example, btnPricingTable_7 gives 7, which selects txtPricingTable_7.
            PricingTableBox(SlotNumber(CType(sender, Control).Name)).LookupCode(True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the effective dates stored for the pricing on screen; the one picked is loaded.
    ''' </summary>
    Private Sub btnBrowseEffectiveDate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBrowseEffectiveDate.Click
        Try
            ' A header ID of 0 means the pricing is not stored yet, so there are no dates to list.
            ' ShowPricing also hides this button then.
            If _typPricingHeader.ID = 0 Then Exit Sub
            Dim dtsDates As DataSet = _typConnection.dbcConnector.GetDataSet(clsPricingEffectiveDate.GetSQL_PricingEffectiveDate(_typConnection, " WHERE PricingHeaderID = @PricingHeaderID ORDER BY EffectiveDate DESC"), "Table", New Hashtable From {{"@PricingHeaderID", _typPricingHeader.ID}})
            ' The method continues only when the result is known to be not empty, so an error
            ' result also shows no menu.
            If _typConnection.dbcConnector.DatasetIsEmpty(dtsDates) <> TrueFalseErrorType.False Then Exit Sub
            Dim mnuDates As New ContextMenuStrip
            For Each drwDate As DataRow In dtsDates.Tables(0).Rows
                Dim dteDate As Date = CDate(drwDate("EffectiveDate"))
                ' Picking a date sets the effective date control, and its ValueChanged handler
                ' then loads the pricing stored at that date.
                mnuDates.Items.Add(_typConnection.mlpProcessor.FormatDate(dteDate), Nothing, Sub() dtpEffectiveDate.Value = dteDate)
            Next
            ' Drops the menu down just below the button.
            mnuDates.Show(btnBrowseEffectiveDate, New Point(0, btnBrowseEffectiveDate.Height))
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the pricing listing of this pricing type, where the rates are searched.
    ''' </summary>
    Private Sub btnRateSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRateSearch.Click
        Try
            ' The listing opens modeless, next to this form.
            Dim frmListing As New frmPricing_Listing(_typConnection)
            frmListing.PricingType = _ePricingType
            frmListing.Show()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub chkSupplierInit_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkSupplierInit.CheckedChanged
        Try
            lblSupplier.Visible = chkSupplierInit.Checked
            txtSupplier.Visible = chkSupplierInit.Checked
            btnBrowseSupplier.Visible = chkSupplierInit.Checked
            lblClaimAmount.Visible = chkSupplierInit.Checked
            txtClaimAmount.Visible = chkSupplierInit.Checked
            ' Supplier and claim are cleared only on a user's untick. While loading, ShowPricing
            ' sets those fields itself.
            If Not chkSupplierInit.Checked And Not _bIsLoading Then
                txtSupplier.PopulateDetails(-1)
                txtClaimAmount.Text = ""
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' A date that already holds a pricing for these tables loads it; otherwise the values on
    ''' screen stay and are saved under the new date.
    ''' </summary>
    Private Sub dtpEffectiveDate_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpEffectiveDate.ValueChanged
        Try
            If _bIsLoading Then Exit Sub
            AssignTablesToHeader()
            ' GetPricing runs on a clone that carries the new date, and the result is read from
            ' the clone. Only when a pricing exists at that date does LoadPricing reload the
            ' screen.
            Dim typHeader As cls_PricingHeader = CType(_typPricingHeader.Clone, cls_PricingHeader)
            typHeader.PricingEffectiveDate.EffectiveDate = dtpEffectiveDate.Value.Date
            clsPricing.GetPricing(typHeader, _typConnection)
            If typHeader.PricingEffectiveDate.ID > 0 Then LoadPricing()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub dtpEndDate_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpEndDate.ValueChanged
        Try
            If _bIsLoading Then Exit Sub
            ' Any change of the value ticks the box, so the date counts as entered.
            dtpEndDate.Checked = True
            ' For example, an end date one day before the effective date is rejected, and the end
            ' date goes back to its loaded value or to empty.
            If dtpEndDate.Value.Date < dtpEffectiveDate.Value.Date Then
                _typConnection.chlHandler.MLMsg_Handler("stdInvalidRange", MsgBoxStyle.Exclamation, lblEndDate.Text)
                ' Setting the flag keeps the restore from re-entering this handler.
                _bIsLoading = True
                dtpEndDate.Checked = (_dteOrgEndDate <> Date.MinValue)
                If dtpEndDate.Checked Then dtpEndDate.Value = _dteOrgEndDate Else dtpEndDate.EditValue = Nothing
                _bIsLoading = False
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps each break's "to" quantity (the next break's "from") and one blank row at the end.
    ''' </summary>
    Private Sub gdvQtyBreak_CellValueChanged(ByVal sender As Object, ByVal e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs) Handles gdvQtyBreak.CellValueChanged
        Try
            ' DataSource is Nothing until ShowPricing first builds the break table.
            If _bIsLoading Or grdQtyBreak.DataSource Is Nothing Then Exit Sub
            ' Set so that the QtyTo values and the blank row written by RefreshQtyBreakGrid are
            ' not handled as user edits. It is reset outside the Try, even after an error.
            _bIsLoading = True
            ' Only a change to a "from" quantity moves the ranges. Value edits leave the "to"
            ' column as it is.
            If e.Column.FieldName = "QtyFrom" Then RefreshQtyBreakGrid()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        _bIsLoading = False
    End Sub

    Private Sub txtMaximumQtyType_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMaximumQtyType.ID_Changed
        Try
            ' Only a limited or capped type takes a quantity.
            txtMaximumQty.Visible = UsesMaximumQty()
            ' Each UsesMaximumQty call reads the chosen type again through MaximumQtyType.
            lblMaximumValue.Visible = UsesMaximumQty()
            clsCommonFunctions.ChangeReadonlyAdvTextbox(txtMaximumQty, Not UsesMaximumQty(), _typConnection)
            If Not UsesMaximumQty() Then txtMaximumQty.Text = ""
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub txtPricingCode_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPricingCode.ID_Changed
        Try
            ' Skipped while the form is loading a record or clearing, because that code loads the
            ' pricing itself.
            If _bIsLoading Then Exit Sub
            _bIsLoading = True
            ' False empties every slot. The ID_Changed events that emptying raises are suppressed
            ' by the flag, so LoadPricing runs once, below.
            LoadPricingCode(txtPricingCode.ID, False)
            _bIsLoading = False
            LoadPricing()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Outside the Try, so the flag is cleared even when loading the code fails.
        _bIsLoading = False
    End Sub

    ''' <summary>
    ''' A table value changed: the pricing of the new key is read.
    ''' </summary>
    Private Sub txtPricingTable_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPricingTable_1.ID_Changed, txtPricingTable_2.ID_Changed, txtPricingTable_3.ID_Changed, txtPricingTable_4.ID_Changed, txtPricingTable_5.ID_Changed, txtPricingTable_6.ID_Changed, txtPricingTable_7.ID_Changed, txtPricingTable_8.ID_Changed, txtPricingTable_9.ID_Changed, txtPricingTable_10.ID_Changed, txtPricingTable_11.ID_Changed, txtPricingTable_12.ID_Changed
        Try
            Dim iLine As Integer = SlotNumber(CType(sender, Control).Name)
            ' The units offered are those of the product in the product slot.
            If iLine = _iProductFieldNum And _iUOMFieldNum > 0 Then
                PricingTableBox(_iUOMFieldNum).SearchCondition("ProductID") = PricingTableBox(iLine).ID
            End If
            ' The unit filter above is kept up to date even while loading; only the reload waits.
            If _bIsLoading Then Exit Sub
            LoadPricing()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Load, Clear and Save"

    ''' <summary>
    ''' The pricing code on screen (Nothing when none). What it uses is read from here, not from
    ''' the controls' Visible, which is False for every control until the form is shown.
    ''' </summary>
    Private _typPricingCodeVars As clsNewPricingCodeVariables

    ''' <summary>
    ''' False for every slot while no code is loaded. Otherwise True only when one of the code's
    ''' tables sits at that line number.
    ''' </summary>
    Private Function SlotUsed(ByVal iLine As Integer) As Boolean
        Return _typPricingCodeVars IsNot Nothing AndAlso _typPricingCodeVars.CodeTablesList.Any(Function(x) x.PricingTableLineNumber = iLine)
    End Function

    Private Function UsesQtyBreak() As Boolean
        Return _typPricingCodeVars IsNot Nothing AndAlso _typPricingCodeVars.IsQuantityBreak
    End Function

    ''' <summary>
    ''' The minimum value is shown while no code is loaded, unlike the other optional fields, which
    ''' need a code.
    ''' </summary>
    Private Function UsesMinimumValue() As Boolean
        Return _typPricingCodeVars Is Nothing OrElse Not _typPricingCodeVars.IsHideMinimumValue
    End Function

    Private Function UsesMaximumQtyType() As Boolean
        Return _typPricingCodeVars IsNot Nothing AndAlso Not _typPricingCodeVars.IsHideMaximumQty
    End Function

    ''' <summary>
    ''' For example, with no maximum type picked, MaximumQtyType returns Infinite, so no quantity is
    ''' asked for.
    ''' </summary>
    Private Function UsesMaximumQty() As Boolean
        Return UsesMaximumQtyType() AndAlso MaximumQtyType() <> enumMaximumValueType.Infinite
    End Function

    Private Function UsesEndDate() As Boolean
        Return _typPricingCodeVars IsNot Nothing AndAlso _typPricingCodeVars.IsUseEndDate
    End Function

    ''' <summary>
    ''' Looks the slot up by name through SlotControl. That lookup takes the first match, so iLine
    ''' must be one of the twelve slot numbers, or indexing the empty result throws.
    ''' </summary>
    Private Function PricingTableBox(ByVal iLine As Integer) As LANTAVIA_DX_Textbox_Advanced
        Return CType(SlotControl("txtPricingTable_", iLine), LANTAVIA_DX_Textbox_Advanced)
    End Function

    Private Function SlotControl(ByVal sPrefix As String, ByVal iLine As Integer) As Control
        ' Controls.Find with True searches nested panels as well as the form's direct children.
        Return Me.Controls.Find(sPrefix & iLine, True)(0)
    End Function

    ''' <summary>
    ''' For example, "txtPricingTable_12" gives "12", which converts to 12.
    ''' </summary>
    Private Function SlotNumber(ByVal sControlName As String) As Integer
        Return CInt(sControlName.Substring(sControlName.LastIndexOf("_"c) + 1))
    End Function

    ''' <summary>
    ''' The listing a table slot browses: the client's listing of the table type's rows; none for a
    ''' type without one.
    ''' </summary>
    Private Function TableListingName(ByVal eTableType As enumPricingTableType) As String
        Select Case eTableType
            Case enumPricingTableType.Debtor : Return "mnudebtor_listbox"
            Case enumPricingTableType.Creditor : Return "mnuCreditor_Listbox"
            Case enumPricingTableType.Product : Return "mnuIMS_Product_Listbox"
            Case enumPricingTableType.Warehouse : Return "mnuWarehouse_Listbox"
            Case enumPricingTableType.Driver : Return "mnudriver_listbox"
        End Select
        ' Other table types, such as unit of measure, get an empty listing name.
        Return ""
    End Function

    Private Function MaximumQtyType() As enumMaximumValueType
        ' An empty maximum type counts as Infinite.
        If txtMaximumQtyType.ID <= 0 Then Return enumMaximumValueType.Infinite
        ' The enum value is NumField1 of the chosen PRICING_MAX_VALUE_TYPE parameter row.
        ' ShowPricing does the reverse lookup by the same field.
        Return CType(clsParamVar.GetEnum(_typConnection, "PRICING_MAX_VALUE_TYPE", txtMaximumQtyType.ID, ReturnTypes.NumField1, False), enumMaximumValueType)
    End Function

    ''' <summary>
    ''' Sets the screen up for pricing code lPricingCodeID: one slot per table of the code (its
    ''' caption and lookup), and the value fields the code uses. bKeepTables keeps the table IDs
    ''' of the header (a record being loaded); otherwise the slots are emptied.
    ''' </summary>
    Private Sub LoadPricingCode(ByVal lPricingCodeID As Long, ByVal bKeepTables As Boolean)
        Try
            ' The code variables and the product and unit slots are reset first, so nothing from
            ' the previous code remains if it has no such tables.
            _typPricingCodeVars = Nothing
            _lPricingCodeID = lPricingCodeID
            _iProductFieldNum = 0
            _iUOMFieldNum = 0
            If lPricingCodeID > 0 Then
                _typPricingCodeVars = New clsNewPricingCodeVariables(lPricingCodeID, _typConnection)
                _typPricing.PricingCodeInfo = _typPricingCodeVars.prmPricingCode
            Else
                ' With no code, an empty parameter gives a blank TextField3, which Val below turns
                ' into a pricing type of 0.
                _typPricing.PricingCodeInfo = New cls_Param
            End If
            _typPricingHeader.PricingCodeID = lPricingCodeID
            ' Val reads the pricing type from the code's TextField3; text that is not numeric
            ' reads as 0.
            _typPricingHeader.PricingTypeID = CLng(Val(_typPricing.PricingCodeInfo.TextField3))

            For iLine As Integer = 1 To 12
                Dim typTable As cls_PricingTable = Nothing
                ' The lambda compares against iSlot, a copy made inside the loop body, rather than
                ' against the For variable.
                Dim iSlot As Integer = iLine
                If _typPricingCodeVars IsNot Nothing Then typTable = _typPricingCodeVars.CodeTablesList.FirstOrDefault(Function(x) x.PricingTableLineNumber = iSlot)
                Dim txtTable As LANTAVIA_DX_Textbox_Advanced = PricingTableBox(iLine)
                Dim bVisible As Boolean = typTable IsNot Nothing
                SlotControl("lblPricingTable_", iLine).Visible = bVisible
                SlotControl("btnPricingTable_", iLine).Visible = bVisible
                SlotControl("chkRetain", iLine).Visible = bVisible
                txtTable.Visible = bVisible
                ' Writes the late-bound property PricingTableTypeID_n of the header: the table
                ' type for a used slot, 0 for an unused one.
                CallByName(_typPricingHeader, "PricingTableTypeID_" & iLine, CallType.Let, If(bVisible, typTable.TableTypeID, 0))
                ' True, from LoadRecord and ClearForm, keeps the header's table IDs and the boxes'
                ' contents. ClearForm then decides slot by slot.
                If Not bKeepTables Then
                    CallByName(_typPricingHeader, "PricingTableID_" & iLine, CallType.Let, 0)
                    txtTable.PopulateDetails(-1)
                End If
                If bVisible Then
                    SlotControl("lblPricingTable_", iLine).Text = typTable.TableParamClass.Description
                    ' ValidateForm reads this Tag to let a slot that allows blanks stay empty.
                    txtTable.Tag = typTable.AllowBlanks
                    txtTable.ParamName = typTable.TableParamClass.TextField2
                    ' A table backed by a parameter list is looked up by its parameter name. Any
                    ' other table uses a details object and the listing from TableListingName.
                    If txtTable.ParamName <> "" Then
                        txtTable.DetailsObject = Nothing
                        txtTable.MenuName = ""
                    Else
                        txtTable.DetailsObject = clsPricingTable.GetDetailsObject(typTable)
                        ' When the table type has no details object of its own, a general one is
                        ' built from the table's description.
                        If txtTable.DetailsObject Is Nothing Then txtTable.DetailsObject = New clsGetDetails(typTable.TableParamClass.Description, _typConnection)
                        txtTable.MenuName = TableListingName(typTable.TableTypeEnum)
                    End If
                    If typTable.TableTypeEnum = enumPricingTableType.Product Then _iProductFieldNum = iLine
                    If typTable.TableTypeEnum = enumPricingTableType.UnitOfMeasure Then _iUOMFieldNum = iLine
                End If
            Next
            ' When the code has both a product table and a unit table, the unit slot turns into
            ' the product-unit listing, filtered by the product currently chosen.
            If _iProductFieldNum > 0 And _iUOMFieldNum > 0 Then
                With PricingTableBox(_iUOMFieldNum)
                    .ParamName = ""
                    .DetailsObject = Nothing
                    .MenuName = "mnuProductUOM_Listbox"
                    .SearchCondition("ProductID") = PricingTableBox(_iProductFieldNum).ID
                End With
            End If

            ' Visibility follows the code's variables. With no code, only the minimum value is
            ' shown.
            lblQtyBreak.Visible = UsesQtyBreak()
            grdQtyBreak.Visible = UsesQtyBreak()
            lblMinimumValue.Visible = UsesMinimumValue()
            txtMinimumValue.Visible = UsesMinimumValue()
            lblMaximumQtyType.Visible = UsesMaximumQtyType()
            txtMaximumQtyType.Visible = UsesMaximumQtyType()
            btnBrowseMaximumQtyType.Visible = UsesMaximumQtyType()
            txtMaximumQty.Visible = UsesMaximumQty()
            lblMaximumValue.Visible = UsesMaximumQty()
            lblEndDate.Visible = UsesEndDate()
            dtpEndDate.Visible = UsesEndDate()
            chkRetainEndDate.Visible = UsesEndDate()
            ' The designer lays the supplier-initiated box where the quantity breaks go: a price without breaks may be a supplier's.
            chkSupplierInit.Visible = _typPricingCodeVars IsNot Nothing AndAlso Not UsesQtyBreak()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the header handed in by the caller (PricingHeader) at its effective date.
    ''' </summary>
    Private Sub LoadRecord()
        Try
            ' The flag keeps the PopulateDetails calls and the date change below from running
            ' their change handlers; LoadPricing runs once, at the end.
            _bIsLoading = True
            txtPricingCode.PopulateDetails(_typPricingHeader.PricingCodeID)
            ' True keeps the table IDs of the header handed in, so the loop below can show them.
            LoadPricingCode(_typPricingHeader.PricingCodeID, True)
            For iLine As Integer = 1 To 12
                ' Reads the late-bound header property PricingTableID_n for each slot the code
                ' uses.
                If SlotUsed(iLine) Then PricingTableBox(iLine).PopulateDetails(CLng(CallByName(_typPricingHeader, "PricingTableID_" & iLine, CallType.Get)))
            Next
            dtpEffectiveDate.Value = _typPricingHeader.PricingEffectiveDate.EffectiveDate.Date
            _bIsLoading = False
            ' ShowPricing sets and restores the flag itself, so it is cleared before this call.
            LoadPricing()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        _bIsLoading = False
    End Sub

    ''' <summary>
    ''' Reads the pricing of the code, tables and effective date on screen and shows it; a key
    ''' with no pricing shows an empty, active one to be added.
    ''' </summary>
    Private Sub LoadPricing()
        Try
            ' GetPricing finds the pricing by the code, table IDs and effective date in the
            ' header, so these are copied from the screen first.
            AssignTablesToHeader()
            _typPricingHeader.PricingEffectiveDate.EffectiveDate = dtpEffectiveDate.Value.Date
            clsPricing.GetPricing(_typPricingHeader, _typConnection)
            With _typPricingHeader.PricingEffectiveDate
                If .ID > 0 Then
                    ' A stored effective-date row has its quantity breaks read and sorted through
                    ' ConvertArrayToSortedList.
                    .QuantityBreak = clsPricingQuantityBreak.ConvertArrayToSortedList(_typConnection, clsPricingQuantityBreak.GetPricingQuantityBreak_ByPricingEffectiveID(.ID, _typConnection))
                    ' This snapshot is what SavePricing logs changes against.
                    _typOrig_PricingHeader = CType(_typPricingHeader.Clone, cls_PricingHeader)
                Else
                    ' The breaks are cleared so that a key without a pricing does not show the
                    ' previous key's breaks.
                    .QuantityBreak.Clear()
                    _typOrig_PricingHeader = Nothing
                End If
            End With
            ShowPricing()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub AssignTablesToHeader()
        _typPricingHeader.PricingCodeID = _lPricingCodeID
        For iLine As Integer = 1 To 12
            ' Unused slots are written as 0, so a slot left over from an earlier code carries no
            ' ID into the lookup or the save.
            CallByName(_typPricingHeader, "PricingTableID_" & iLine, CallType.Let, If(SlotUsed(iLine), PricingTableBox(iLine).ID, 0))
        Next
    End Sub

    Private Sub ShowPricing()
        ' The caller's flag is restored at the end instead of False, so a call made from
        ' LoadRecord or ClearForm keeps loading in force.
        Dim bWasLoading As Boolean = _bIsLoading
        Try
            _bIsLoading = True
            With _typPricingHeader.PricingEffectiveDate
                ' The save ends an open range 100 years ahead; such an end date was not entered.
                _dteOrgEffectiveDate = .EffectiveDate
                _dteOrgEndDate = If(.ID > 0 And .EndDate < Today.AddYears(50), .EndDate, Date.MinValue)
                dtpEffectiveDate.Value = .EffectiveDate.Date
                dtpEndDate.Checked = (_dteOrgEndDate <> Date.MinValue)
                If dtpEndDate.Checked Then dtpEndDate.Value = _dteOrgEndDate Else dtpEndDate.EditValue = Nothing
                dtpReviewDate.Checked = (.ReviewDate <> Date.MinValue)
                If dtpReviewDate.Checked Then dtpReviewDate.Value = .ReviewDate Else dtpReviewDate.EditValue = Nothing
                ' A pricing not yet stored shows blanks here instead of zeros.
                txtFixedValue.Text = If(.ID > 0, .FixedValue.ToString, "")
                txtMinimumValue.Text = If(.ID > 0, .MinimumValue.ToString, "")
                txtNotes.Text = .Notes
                txtComments.Text = .Comments
                chkActive.Checked = (.Active = YesNoType.Yes)
                chkSupplierInit.Checked = (.SupplierID > 0)
                txtSupplier.PopulateDetails(If(.SupplierID > 0, .SupplierID, -1))
                txtClaimAmount.Text = If(.SupplierID > 0, .ClaimAmount.ToString, "")
                ' Reverse of MaximumQtyType: finds the parameter row whose NumField1 equals the
                ' stored enum.
                Dim typMaxType As cls_Param = clsParamVar.GetClass(_typConnection, "PRICING_MAX_VALUE_TYPE", ReturnTypes.NumField1, CInt(.MaximumQtyTypeEnum), False)
                ' A new pricing, or one with no matching parameter, leaves the type empty, which
                ' counts as Infinite.
                txtMaximumQtyType.PopulateDetails(If(typMaxType Is Nothing OrElse .ID = 0, -1, typMaxType.ID))
                txtMaximumQty.Visible = UsesMaximumQty()
                lblMaximumValue.Visible = UsesMaximumQty()
                clsCommonFunctions.ChangeReadonlyAdvTextbox(txtMaximumQty, Not UsesMaximumQty(), _typConnection)
                txtMaximumQty.Text = If(UsesMaximumQty(), .MaximumQty.ToString, "")
                ' A stored pricing may be saved again as a new effective date, and its dates browsed.
                btnSaveAsNew.Visible = .ID > 0 And _eMode <> enumFormOpeningMode.VIEW
                btnBrowseEffectiveDate.Visible = _typPricingHeader.ID > 0

                Dim dtbBreaks As New DataTable("Table")
                dtbBreaks.Columns.Add("QtyFrom", GetType(Decimal))
                ' QtyTo is text so the highest break can show an empty "to".
                dtbBreaks.Columns.Add("QtyTo", GetType(String))
                dtbBreaks.Columns.Add("FixedValue", GetType(Decimal))
                dtbBreaks.Columns.Add("ValuePerUnit", GetType(Decimal))
                _iColQty = 0 : _iColToQty = 1 : _iColFixedValue = 2 : _iColValuePerUnit = 3
                ' QuantityBreak is a sorted list, so the rows come in ascending "from" order.
                For Each typBreak As cls_PricingQuantityBreak In .QuantityBreak.Values
                    dtbBreaks.Rows.Add(typBreak.QtyFrom, "", typBreak.FixedValue, typBreak.ValuePerUnit)
                Next
                ' Bound through a DataView that RefreshQtyBreakGrid and SaveFormToClass get back
                ' by casting DataSource.
                grdQtyBreak.DataSource = New DataView(dtbBreaks)
                RefreshQtyBreakGrid()
            End With
            lblLastUpdatedDate.Text = If(_typPricingHeader.ID > 0, _typConnection.mlpProcessor.FormatDate(_typPricingHeader.LastUpdated, "DATE_AndTime"), "")
            clsPricingAuditLog.RefreshGridData(_typConnection, grdPricingAuditLog, _typPricingHeader.ID, True)
            ' The grid's own rule (RefreshGridData): shown when it has rows and the user may see them.
            lblPricingAuditLog.Visible = grdPricingAuditLog.Rows_Count > 0 And _typConnection.chlHandler.SecurityObject.Permission("mnuPricingChangeLog")
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Outside the Try, so the flag is restored even after an error.
        _bIsLoading = bWasLoading
    End Sub

    ''' <summary>
    ''' Each break runs to the next higher break's "from" quantity; the highest has no end. A blank
    ''' row is kept at the end for the next break. The rows keep their order: the grid may still be
    ''' committing the edit that called this.
    ''' </summary>
    Private Sub RefreshQtyBreakGrid()
        Dim dtvBreaks As DataView = CType(grdQtyBreak.DataSource, DataView)
        If dtvBreaks Is Nothing Then Exit Sub
        Dim lstFrom As New List(Of Decimal)
        For Each drvBreak As DataRowView In dtvBreaks
            ' Rows with an empty "from" are left out of the list of break starts.
            If Not IsDBNull(drvBreak(_iColQty)) Then lstFrom.Add(CDec(drvBreak(_iColQty)))
        Next
        lstFrom.Sort()
        For Each drvBreak As DataRowView In dtvBreaks
            If IsDBNull(drvBreak(_iColQty)) Then Continue For
            ' Worked example: "from" values 10, 0 and 50 sort to [0, 10, 50]. The row with 10 sits
            ' at index 1, so its "to" is item 2, "50". The row with 50 gets index 3, which equals
            ' the count, so its "to" is empty.
            Dim iNext As Integer = lstFrom.IndexOf(CDec(drvBreak(_iColQty))) + 1
            drvBreak(_iColToQty) = If(iNext < lstFrom.Count, lstFrom(iNext).ToString, "")
        Next
        ' A blank row is added only when every row has a "from", that is, when no blank row is
        ' left. For example, 3 filled rows out of 3 gets a fourth row. VIEW mode adds none.
        If _eMode <> enumFormOpeningMode.VIEW And lstFrom.Count = dtvBreaks.Count Then dtvBreaks.Table.Rows.Add(dtvBreaks.Table.NewRow())
        ' The column is checked for Nothing before its visibility is set.
        If gdvQtyBreak.Columns("QtyTo") IsNot Nothing Then gdvQtyBreak.Columns("QtyTo").Visible = _bShowQtyToCol
    End Sub

    ''' <summary>
    ''' Empties the screen for the next pricing. With bRetain the fields whose Retain box is
    ''' ticked keep their values.
    ''' </summary>
    Private Sub ClearForm(ByVal bRetain As Boolean)
        Dim bWasLoading As Boolean = _bIsLoading
        Try
            _bIsLoading = True
            ' The pricing code is kept only when retaining and its Retain box is ticked.
            Dim bKeepCode As Boolean = bRetain And chkRetainPricingCode.Checked
            If Not bKeepCode Then txtPricingCode.PopulateDetails(-1)
            ' A new header drops the stored ID, so the next save adds a pricing instead of
            ' changing the last one.
            _typPricingHeader = New cls_PricingHeader
            _typOrig_PricingHeader = Nothing
            ' True stops LoadPricingCode from emptying the slots, so the loop below can keep the
            ' retained ones.
            LoadPricingCode(txtPricingCode.ID, True)
            For iLine As Integer = 1 To 12
                ' A slot is emptied unless the code is kept and that slot's Retain box is ticked.
                ' Without a kept code, every slot is emptied.
                If Not (bKeepCode And CType(SlotControl("chkRetain", iLine), LANTAVIA_DX_Checkbox).Checked) Then PricingTableBox(iLine).PopulateDetails(-1)
            Next
            AssignTablesToHeader()
            If Not (bRetain And chkRetainEffectiveDate.Checked) Then dtpEffectiveDate.Value = Today
            _typPricingHeader.PricingEffectiveDate.EffectiveDate = dtpEffectiveDate.Value.Date
            ' The end and review dates are read before ShowPricing blanks them, so they can be put
            ' back when retained.
            Dim dteEndDate As Date = If(dtpEndDate.Checked, dtpEndDate.Value, Date.MinValue)
            Dim dteReviewDate As Date = If(dtpReviewDate.Checked, dtpReviewDate.Value, Date.MinValue)
            ShowPricing()
            ' An end or review date is put back only when retaining, its box is ticked and a date
            ' had been entered.
            If bRetain And chkRetainEndDate.Checked And dteEndDate <> Date.MinValue Then
                dtpEndDate.Checked = True
                dtpEndDate.Value = dteEndDate
            End If
            If bRetain And chkRetainReviewDate.Checked And dteReviewDate <> Date.MinValue Then
                dtpReviewDate.Checked = True
                dtpReviewDate.Value = dteReviewDate
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        _bIsLoading = bWasLoading
    End Sub

    Private Function ValidateForm() As Boolean
        Try
            If _lPricingCodeID <= 0 Then
                _typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, lblPricingCode.Text)
                Return False
            End If
            For iLine As Integer = 1 To 12
                With PricingTableBox(iLine)
                    ' Rejects a used slot left empty unless its Tag, set from AllowBlanks, is
                    ' True. A Tag of Nothing counts as blanks not allowed.
                    If SlotUsed(iLine) And .ID <= 0 And Not CBool(If(.Tag, False)) Then
                        _typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, SlotControl("lblPricingTable_", iLine).Text)
                        Return False
                    End If
                End With
            Next
            For Each lblValue As LANTAVIA_DX_Label In {lblFixedValue, lblMinimumValue, lblClaimAmount, lblMaximumValue}
                ' Each value box is named as its label (lblFixedValue, txtFixedValue), but for the maximum.
                Dim txtValue As Control = If(lblValue Is lblMaximumValue, txtMaximumQty, Me.Controls.Find("txt" & lblValue.Name.Substring(3), True)(0))
                ' Only non-blank text is checked. A blank value is saved as 0 through Val.
                If txtValue.Text.Trim <> "" And Not IsNumeric(txtValue.Text) Then
                    _typConnection.chlHandler.MLMsg_Handler("stdNumberInvalid", MsgBoxStyle.Exclamation, lblValue.Text)
                    Return False
                End If
            Next
            ' The end date is checked only when the code uses one and its box is ticked.
            If UsesEndDate() And dtpEndDate.Checked AndAlso dtpEndDate.Value.Date < dtpEffectiveDate.Value.Date Then
                _typConnection.chlHandler.MLMsg_Handler("stdInvalidRange", MsgBoxStyle.Exclamation, lblEndDate.Text)
                Return False
            End If
            If chkSupplierInit.Checked And txtSupplier.ID <= 0 Then
                _typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, lblSupplier.Text)
                Return False
            End If
            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception.
        Return False
    End Function

    Private Function SaveFormToClass(ByVal bAsNew As Boolean) As Boolean
        Try
            If Not ValidateForm() Then Return False
            ' Commits any cell still being edited, so the loop below reads its value.
            gdvQtyBreak.CloseEditor()
            AssignTablesToHeader()
            With _typPricingHeader.PricingEffectiveDate
                ' An ID of 0 makes the effective-date row new, while PricingHeaderID keeps it
                ' under the same header.
                If bAsNew Then .ID = 0
                .PricingHeaderID = _typPricingHeader.ID
                .EffectiveDate = dtpEffectiveDate.Value.Date
                ._UseEndDate = UsesEndDate() And dtpEndDate.Checked
                .EndDate = If(._UseEndDate, dtpEndDate.Value.Date, Nothing)
                .ReviewDate = If(dtpReviewDate.Checked, dtpReviewDate.Value.Date, Nothing)
                ' Val turns blank text into 0.
                .FixedValue = Val(txtFixedValue.Text)
                .MinimumValue = If(UsesMinimumValue(), Val(txtMinimumValue.Text), 0)
                .Active = If(chkActive.Checked, YesNoType.Yes, YesNoType.No)
                .Notes = txtNotes.Text
                .Comments = txtComments.Text
                .SupplierID = If(chkSupplierInit.Checked, txtSupplier.ID, 0)
                .ClaimAmount = If(chkSupplierInit.Checked, CDec(Val(txtClaimAmount.Text)), 0)
                .MaximumQtyTypeEnum = If(UsesMaximumQtyType(), MaximumQtyType(), enumMaximumValueType.Infinite)
                .MaximumQty = If(UsesMaximumQty(), CDec(Val(txtMaximumQty.Text)), 0)
                .QuantityBreak.Clear()
                If UsesQtyBreak() Then
                    For Each drvBreak As DataRowView In CType(grdQtyBreak.DataSource, DataView)
                        If IsDBNull(drvBreak(_iColQty)) Then Continue For
                        Dim typBreak As New cls_PricingQuantityBreak
                        typBreak.QtyFrom = CDec(drvBreak(_iColQty))
                        ' The highest break's empty "to" becomes 0.
                        typBreak.QtyTo = CDec(Val(drvBreak(_iColToQty).ToString))
                        typBreak.FixedValue = CDec(Val(drvBreak(_iColFixedValue).ToString))
                        typBreak.ValuePerUnit = CDec(Val(drvBreak(_iColValuePerUnit).ToString))
                        ' Breaks are keyed by their "from" quantity, so when two rows share a
                        ' "from", the later row wins.
                        .QuantityBreak(typBreak.QtyFrom) = typBreak
                    Next
                End If
            End With
            ' Hands the filled header to _typPricing, which GetSQL_SavePricing reads.
            _typPricing.Pricing = _typPricingHeader
            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Saves the pricing through clsPricing in one transaction, with the audit log of what
    ''' changed against the loaded record; the screen is then cleared for the next one.
    ''' </summary>
    Private Sub SavePricing(ByVal bAsNew As Boolean)
        Try
            If Not SaveFormToClass(bAsNew) Then Exit Sub
            Dim sSQL As String = clsPricing.GetSQL_SavePricing(_typPricing, _typConnection)
            ' Empty when the user declined to overwrite the pricing that exists at this date.
            If sSQL.Trim = "" Then Exit Sub

            ' The steps run in order: begin the transaction, write the change log, run the save
            ' SQL, commit. The first failure rolls everything back and reports the connector's
            ' error, and the screen is not cleared, so the entries stay.
            Dim bResult As Boolean = _typConnection.dbcConnector.BeginTransaction()
            ' Changes are logged only when updating a loaded pricing. A new pricing, or one saved
            ' as new, has nothing to compare against.
            If bResult And Not bAsNew And _typOrig_PricingHeader IsNot Nothing Then
                bResult = clsPricing.ExamineAndLogPricingChanges(_typConnection, _typOrig_PricingHeader, _typPricingHeader, True)
            End If
            If bResult Then bResult = _typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult Then bResult = _typConnection.dbcConnector.CommitTransaction()
            If Not bResult Then
                _typConnection.dbcConnector.RollbackTransaction()
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Sub
            End If

            _typConnection.chlHandler.MLMsg_Handler("stdSaved", MsgBoxStyle.Information)
            ' True keeps the retained fields for the next entry.
            ClearForm(True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
