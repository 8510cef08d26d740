' Sets up a form for reviewing and editing product price levels. The constructor stores the
' connection and builds readers for two default-value sections before the designer controls are
' created. On Load the form reads client preferences to decide which header controls show. It then
' initialises the lookups, table style, data and the price-level selection grid, and finally
' either prompts for a product or lists its data. The selection grid has a check column "Selected"
' that holds 1 or 0. Its DefaultDiscount and MarkUpPercent columns become editable only for
' selected rows while chkApplyGridPct is checked, and conditional formatting greys or highlights
' the same cells.
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities

Partial Public Class frmProductPriceLevels
   Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    ''' <summary>
    ''' Both readers and the rounding variables are built before InitializeComponent, so they
    ''' already exist while the designer code runs.
    ''' </summary>
    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        MyBase.New()

        _typConnection = typConnection
        ' Two readers over different default sections: PRODUCT_PRICE_LEVELS gives the precision
        ' and include-inactive settings, and INVENTORY_PRICING gives the cost display type read in
        ' Load.
        _typDefaultValueVar = New clsDefaultValueVar(typConnection, "PRODUCT_PRICE_LEVELS")
        _typDefaultInventoryPricing = New clsDefaultValueVar(typConnection, "INVENTORY_PRICING")
        _typRoundingDirectionVar = New clsRoundingDirectionVariables(typConnection)

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Declared WithEvents so that _rchCheckBoxColumn_CheckedChanged fires.
    ''' Initialise_PriceLevelSelectionGrid registers it with the grid and assigns it to the
    ''' "Selected" column.
    ''' </summary>
    Private WithEvents _rchCheckBoxColumn As New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Public _lMaxRows As Long = 0
    ''' <summary>
    ''' True from the start of Load until after the default radio buttons are set. The assignments
    ''' made during setup therefore happen while it is still True.
    ''' </summary>
    Private _bIsLoading As Boolean = False
    Private _bPriceLevelSelectionChanged As Boolean = False
    Private _typSelectionGrid As LANTAVIA_DX_TreeList.clsDataGridInitialiser
    Private _typStringGrid As LANTAVIAGrid.clsStringGrid
    Private _eSystemType As LANTAVIA.Enums.e_SystemType = LANTAVIA.Enums.e_SystemType.Trader
    Private _lLastPurchaseCostID As Long = 0
    ''' <summary>
    ''' The ProductID and UOMID setters clear this flag only while they assign the textbox ID, which
    ''' marks those assignments as made by code rather than by the user.
    ''' </summary>
    Private _bInitialised As Boolean = True

    Public Property Mode() As LANTAVIA.Enums.enumFormOpeningMode
        Get
            ' The getter reads _eMode, which is declared in the other part of this partial class.
            Mode = _eMode
        End Get
        Set(ByVal Value As LANTAVIA.Enums.enumFormOpeningMode)
            _eMode = Value
            ' Only view mode changes a control here. Setting any other mode later does not
            ' re-enable btnSave.
            If _eMode = LANTAVIA.Enums.enumFormOpeningMode.enum_View Then
                btnSave.Enabled = False
            End If
        End Set
    End Property


    Public Property SystemType() As LANTAVIA.Enums.e_SystemType
        Get
            SystemType = _eSystemType
        End Get
        Set(ByVal value As LANTAVIA.Enums.e_SystemType)
            _eSystemType = value
        End Set
    End Property

    Private _bUseShowFinger As Boolean = False

    ''' <summary>
    ''' The getter reads the product textbox ID directly, so it reflects whatever the user last
    ''' chose.
    ''' </summary>
    Public Property ProductID() As Long
        Get
            ProductID = txtProduct.ID()
        End Get
        Set(ByVal Value As Long)
            ' The effective date is reset to now on every assignment, including zero, before the
            ' ID is stored.
            _bInitialised = False
            dtpEffectiveDate.Value = Now
            txtProduct.ID() = Value
            _bInitialised = True
            ' A positive ID re-runs the textbox setup and table style, then fills the product
            ' details. Zero or a negative value only stores the ID and leaves the details
            ' unpopulated.
            If Value > 0 Then
                InitialiseTextbox()
                SetTableStyle()
                txtProduct.PopulateDetails(0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as ProductID, but without resetting the date or re-running setup; details are
    ''' filled only for IDs above zero.
    ''' </summary>
    Public Property UOMID() As Long
        Get
            UOMID = txtUOM.ID
        End Get
        Set(ByVal value As Long)
            _bInitialised = False
            txtUOM.ID = value
            _bInitialised = True
            If value > 0 Then
                txtUOM.PopulateDetails(0)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Load runs its steps in order: preferences, rounding, header layout, defaults, lookups, table
    ''' style, data, grid, then the mode and inactive-filter settings. An exception in any step goes
    ''' to the error handler and skips all later steps.
    ''' </summary>
    Private Sub frmSalesOrderPricing_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            _bIsLoading = True
            Dim objRounding = New clsRounding(_typConnection)

            ' The preference counts as on only when its stored default ID equals the connection's
            ' Yes value; any other value, including none, leaves the finger prompt off.
            _bUseShowFinger = clsClientPreferences.GetClientPrefDefaultID("USE_SHOWFINGER", _typConnection) = clsYesNoVar.Yes(_typConnection)

            _typRounding = objRounding.GetRounding()
            ' If fewer than 10 rounding entries come back, a warning message is shown but loading
            ' continues.
            If _typRounding.Length < 10 Then
                _typConnection.chlHandler.MLMsg_Handler("frmProductPriceLevels_4", MsgBoxStyle.Exclamation)
            End If

            ' When product attributes are on, the style legend and the price-by-style checkbox
            ' show. Otherwise the style row is hidden and the remaining header controls are
            ' restacked.
            If clsClientPreferences.GetClientPrefDefaultID("PRODUCT_ATTRIBUTES", _typConnection) = clsYesNoVar.Yes(_typConnection) Then
                pnlLegendStyle.Visible = True
                lblLegendStyle.Visible = True
                _bUseProductStyles = True
                chkPriceByProductStyle.Visible = True
            Else
                lblProductStyle.Visible = False
                txtProductStyle.Visible = False
                btnBrowseProductStyle.Visible = False

                ' ctlLastControl is passed ByRef and advances only past visible controls, so
                ' hidden ones leave no gap. For example, with txtReportGroup hidden,
                ' dtpEffectiveDate lands 3 pixels below txtUOM.
                Dim ctlLastControl As Control = txtProduct
                SetControlPosition(ctlLastControl, txtUOM, lblUOM)
                SetControlPosition(ctlLastControl, txtReportGroup, lblReportGroup)
                SetControlPosition(ctlLastControl, dtpEffectiveDate, lblEffectiveDate)

                ' The button goes 5 pixels below the last visible control, and the top panel
                ' shrinks to end 2 pixels below the button.
                btnListProducts.Top = ctlLastControl.Top + ctlLastControl.Height + 5
                picHandPointer.Top = btnListProducts.Top
                pnlTop.Height = btnListProducts.Top + btnListProducts.Height + 2
            End If

            ' Val yields 0 for an empty or non-numeric setting, so a missing COST_DISPLAY_TYPE
            ' gives an ID of 0.
            _lLastPurchaseCostID = Val(_typDefaultInventoryPricing.GetValue("COST_DISPLAY_TYPE", LANTAVIA.Enums.EnumReturnValue.Value))
            _iPrintObject = New clsPrintObject
            dtpEffectiveDate.Value = Now
            ' The lookups and table style are set up before LoadDataToGrid, and InitialiseGrid
            ' runs after the data load.
            InitialiseTextbox()
            SetTableStyle()
            LoadDataToGrid(True)
            InitialiseGrid()
            rdoIncreaseBy.Checked = True
            rdoPercents.Checked = True

            ' Cleared only after the radio buttons are checked, so those two assignments still
            ' count as part of loading.
            _bIsLoading = False
            _bExitOnUpdate = False

            ' With no product chosen the form shows the pointer prompt. With a preset product (for
            ' example one set through ProductID before showing), _bExitOnUpdate is set and the
            ' data is listed at once.
            If txtProduct.ID = 0 Then
                ShowFinger()
            Else
                _bExitOnUpdate = True
                ListData()
            End If

            ' View mode is applied again here, after the grid exists, because the grid and the
            ' method group can only be locked once they are set up.
            If _eMode = LANTAVIA.Enums.enumFormOpeningMode.enum_View Then
                grbMethod.Enabled = False
                grbMethod.Visible = False
                grdPriceLevel.ReadOnly = True
                btnSave.Enabled = False
            End If

            'of default defaulted to All Prices should be inactive then it should be unchecked at the start
            If Val(_typDefaultValueVar.GetValue("DEFAULT_INCLUDE_INACTIVE", LANTAVIA.Enums.EnumReturnValue.Value)) = clsYesNoVar.GetValue(_typConnection, YesNoType.Yes) Then
                ' This unchecks the active filter when DEFAULT_INCLUDE_INACTIVE matches the Yes
                ' value; otherwise chkActive keeps its designer state.
                chkActive.Checked = False
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Sub InitialiseGrid()
        Initialise_PriceLevelSelectionGrid()
    End Sub

    ''' <summary>
    ''' Called from Load and from the ProductID setter, so a new DetailsObject is created for the
    ''' product and style lookups each time it runs.
    ''' </summary>
    Private Sub InitialiseTextbox()
        Try
            txtProductGroup.CentralHandler = _typConnection.chlHandler
            txtProduct.CentralHandler = _typConnection.chlHandler
            ' Product searches are limited by the principal ID worked out from the current
            ' SystemType. Setting SystemType before the product therefore changes which products
            ' can be found.
            txtProduct.SearchField1Value = WMS_CommonFunction.GetIMS_PrincipalID(_eSystemType, _typConnection)

            txtProduct.DetailsObject = New clsProduct

            txtUOM.CentralHandler = _typConnection.chlHandler

            ' Val returns a Double, which is converted to Integer here. A missing setting becomes
            ' 0, and that value selects index 0.
            Dim lPrecisionAmount As Integer = Val(_typDefaultValueVar.GetValue("PRECISIONS_FOR_RESULT", LANTAVIA.Enums.EnumReturnValue.Value))
            ' Values are clamped before being used as a combo index: -1 becomes 3, 8 becomes 6,
            ' and 0 to 6 pass through unchanged. The index means a number of decimal places only
            ' if the combo lists them in that order.
            Select Case lPrecisionAmount
                Case < 0
                    lPrecisionAmount = 3
                Case > 6
                    lPrecisionAmount = 6
            End Select

            cmbRoundToNoOfDecimal.SelectedIndex = lPrecisionAmount

            ' Without this permission chkApplyGridPct stays disabled, which in turn keeps both
            ' percentage columns read-only in the grid handlers below.
            If _typConnection.chlHandler.SecurityObject.Permission("mnuProductPriceLevels_EditPercentages") = False Then
                chkApplyGridPct.Enabled = False
            End If

            txtReportGroup.CentralHandler = _typConnection.chlHandler

            txtProductStyle.CentralHandler = _typConnection.chlHandler
            txtProductStyle.DetailsObject = New clsProductStyle

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ' /// grdPriceLevelSelection
    Private Sub Initialise_PriceLevelSelectionGrid()
        Try
            ' The grid is set up by its layout name "grdProductPriceLevelSelection", then filled
            ' from the database before defaults are applied to its dataset.
            grdPriceLevelSelect.InitialiseGrid("grdProductPriceLevelSelection", _typConnection.dbcConnector, _typConnection.chlHandler)
            Me.grdPriceLevelSelect.RefreshData(False)
            If Me.grdPriceLevelSelect.DataSource IsNot Nothing Then
                gcmlFunction.SetDefault(TryCast(Me.grdPriceLevelSelect.DataSource, DataView).Table.DataSet, "")
            End If

            ' Reset after every reload, so a fresh grid starts with no recorded selection change.
            _bPriceLevelSelectionChanged = False
            ' The repository item has to belong to the grid before it is assigned as the
            ' "Selected" column's editor. The column check skips the assignment if the layout has
            ' no such column.
            Me.grdPriceLevelSelect.RepositoryItems.Add(_rchCheckBoxColumn)
            If gdvPriceLevelSelect.Columns("Selected") IsNot Nothing Then
                gdvPriceLevelSelect.Columns("Selected").ColumnEdit = _rchCheckBoxColumn
            End If

            _rchCheckBoxColumn.LookAndFeel.UseDefaultLookAndFeel = True
            _rchCheckBoxColumn.LookAndFeel.UseWindowsXPTheme = True
            ' Two states only: checked stores 1 and unchecked stores 0. These are the same
            ' integers that the format expressions and the row handlers test.
            _rchCheckBoxColumn.AllowGrayed = False
            _rchCheckBoxColumn.ValueChecked = 1
            _rchCheckBoxColumn.ValueUnchecked = 0
            _rchCheckBoxColumn.ValueGrayed = Nothing

            ' The formatting rules are built after the columns exist, because each rule refers to
            ' a column by name.
            PriceLevelSelectionGrid_ApplyCellFormattingRules()
            ' The header row is 34 pixels tall so the wrapped DefaultDiscount and MarkUpPercent
            ' headers fit on two lines.
            gdvPriceLevelSelect.ColumnPanelRowHeight = 34
            gdvPriceLevelSelect.Columns("DefaultDiscount").AppearanceHeader.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
            gdvPriceLevelSelect.Columns("MarkUpPercent").AppearanceHeader.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds all conditional formats from scratch, so it can be rerun without piling up
    ''' duplicate rules.
    ''' </summary>
    Private Sub PriceLevelSelectionGrid_ApplyCellFormattingRules()
        Try
            Dim typStyleFormat As New DevExpress.XtraGrid.StyleFormatCondition(DevExpress.XtraGrid.FormatConditionEnum.Expression)
            ' The grid's font is kept so the highlight rules can make a bold copy of the same
            ' family and size.
            Dim typOptionalButtonFont As Font = grdPriceLevelSelect.Font

            gdvPriceLevelSelect.FormatConditions.Clear()


            gdvPriceLevelSelect.OptionsSelection.EnableAppearanceFocusedRow = False 'To avoid blur background of selected rows  (must be located before gdvPriceLevelSelect Apply Conditions) 

            'Defaultdiscount column must be gray when the line is not selected
            typStyleFormat = New DevExpress.XtraGrid.StyleFormatCondition(DevExpress.XtraGrid.FormatConditionEnum.Expression)
            ' This grays the cell when the row is not selected. The rules
            ' added below handle the highlighted cases.
            typStyleFormat.Expression = "[Selected] <> 1"
            ' Each rule colours only its own column, not the whole row.
            typStyleFormat.ApplyToRow = False
            typStyleFormat.Column = gdvPriceLevelSelect.Columns("DefaultDiscount")
            typStyleFormat.Appearance.ForeColor = System.Drawing.Color.LightGray
            gdvPriceLevelSelect.FormatConditions.Add(typStyleFormat)

            'MarkUpPercent column must be gray when the line is not selected
            typStyleFormat = New DevExpress.XtraGrid.StyleFormatCondition(DevExpress.XtraGrid.FormatConditionEnum.Expression)
            typStyleFormat.Expression = "[Selected] <> 1"
            typStyleFormat.ApplyToRow = False
            typStyleFormat.Column = gdvPriceLevelSelect.Columns("MarkUpPercent")
            typStyleFormat.Appearance.ForeColor = System.Drawing.Color.LightGray
            gdvPriceLevelSelect.FormatConditions.Add(typStyleFormat)

            ' When chkApplyGridPct is unchecked, only the two grey rules are applied and no
            ' percentage cell is highlighted.
            If chkApplyGridPct.Checked = False Then
                Exit Sub
            End If


            typStyleFormat = New DevExpress.XtraGrid.StyleFormatCondition(DevExpress.XtraGrid.FormatConditionEnum.Expression)
            ' DefaultDiscount is highlighted for a selected row whenever its discount is positive.
            typStyleFormat.Expression = "[DefaultDiscount] > 0 AND [Selected] = 1"
            typStyleFormat.ApplyToRow = False
            typStyleFormat.Column = gdvPriceLevelSelect.Columns("DefaultDiscount")
            typStyleFormat.Appearance.ForeColor = System.Drawing.Color.Black
            typStyleFormat.Appearance.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
            typStyleFormat.Appearance.Options.UseBackColor = True
            typStyleFormat.Appearance.Font = New Font(typOptionalButtonFont.FontFamily, typOptionalButtonFont.Size, FontStyle.Bold)
            gdvPriceLevelSelect.FormatConditions.Add(typStyleFormat)

            typStyleFormat = New DevExpress.XtraGrid.StyleFormatCondition(DevExpress.XtraGrid.FormatConditionEnum.Expression)
            ' MarkUpPercent is highlighted only when there is no positive discount, so each
            ' selected row shows at most one highlighted percentage. For example, discount 5 and
            ' markup 10 highlight the discount, while discount 0 and markup 10 highlight the
            ' markup.
            typStyleFormat.Expression = "[DefaultDiscount] <= 0 AND [MarkUpPercent] > 0 AND [Selected] = 1 "
            typStyleFormat.ApplyToRow = False
            typStyleFormat.Column = gdvPriceLevelSelect.Columns("MarkUpPercent")
            typStyleFormat.Appearance.ForeColor = System.Drawing.Color.Black
            typStyleFormat.Appearance.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
            typStyleFormat.Appearance.Options.UseBackColor = True
            typStyleFormat.Appearance.Font = New Font(typOptionalButtonFont.FontFamily, typOptionalButtonFont.Size, FontStyle.Bold)
            gdvPriceLevelSelect.FormatConditions.Add(typStyleFormat)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' An open editor in either percentage column gets the same browse colour as the highlight
    ''' rules, and editors in every other column get the plain window colour.
    ''' </summary>
    Private Sub gdvPriceLevelSelect_ShownEditor(sender As Object, e As EventArgs) Handles gdvPriceLevelSelect.ShownEditor
        Try
            If Me.gdvPriceLevelSelect.FocusedColumn.FieldName = "DefaultDiscount" Or
           Me.gdvPriceLevelSelect.FocusedColumn.FieldName = "MarkUpPercent" Then

                Me.gdvPriceLevelSelect.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
            Else
                Me.gdvPriceLevelSelect.ActiveEditor.BackColor = System.Drawing.SystemColors.Window
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs as the check editor toggles. The new 1 or 0 is written straight into the view row, so
    ''' the checks below and the format rules read the new state before the grid commits the edit.
    ''' </summary>
    Private Sub _rchCheckBoxColumn_CheckedChanged(sender As Object, e As EventArgs) Handles _rchCheckBoxColumn.CheckedChanged
        Try
            Dim iRowIndex As Integer = grdPriceLevelSelect.CurrentRowIndex
            Dim iColIndex As Integer = grdPriceLevelSelect.CurrentCell.ColumnNumber
            Dim typCheckbox As DevExpress.XtraEditors.CheckEdit = sender
            Dim bReadOnlyCol As Boolean = True
            Dim bSelected = False

            Dim dtvPriceLevels As DataView = gdvPriceLevelSelect.DataSource
            ' Returns without changes when no row is focused or there is no data.
            If iRowIndex < 0 Then Return
            If grdPriceLevelSelect.DataSource Is Nothing Then Return
            If typCheckbox.Checked Then
                dtvPriceLevels(iRowIndex)("Selected") = 1
            Else
                dtvPriceLevels(iRowIndex)("Selected") = 0
            End If
            If typCheckbox.Checked Then
                Dim iLevel As Integer = CType(grdPriceLevelSelect.DataSource, DataView)(grdPriceLevelSelect.CurrentRowIndex)("Level")
                bSelected = True
                bReadOnlyCol = False
            Else
                bSelected = False
                bReadOnlyCol = True
            End If

            ' An unchecked chkApplyGridPct locks both percentage columns whatever the row's
            ' selection state.
            If chkApplyGridPct.Checked = False Then
                bReadOnlyCol = True
            End If

            clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevelSelect, "DefaultDiscount", bReadOnlyCol, _typConnection)
            clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevelSelect, "MarkUpPercent", bReadOnlyCol, _typConnection)

            ' Even on an unlocked row, markup stays read-only when OriginalMarkup is 0. An empty
            ' or DBNull value reads as 0 through Val, so it locks the column too.
            If bReadOnlyCol = False Then
                If Val(dtvPriceLevels(iRowIndex).Item("OriginalMarkup").ToString) = 0 Then
                    clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevelSelect, "MarkUpPercent", True, _typConnection)
                End If
            End If

            ' If an editor is still open in a column that has just been locked, it is closed so
            ' the edit does not carry on.
            If Not gdvPriceLevelSelect.ActiveEditor Is Nothing Then
                If bReadOnlyCol Then
                    gdvPriceLevelSelect.CloseEditor()
                End If
            End If

            ' DBNull or Nothing in either percentage cell is replaced with 0, so the row always
            ' holds numbers for the comparisons in the format rules.
            If IsDBNull(dtvPriceLevels(iRowIndex)("DefaultDiscount")) Then _
           dtvPriceLevels(iRowIndex)("DefaultDiscount") = 0
            If dtvPriceLevels(iRowIndex)("DefaultDiscount") Is Nothing Then _
           dtvPriceLevels(iRowIndex)("DefaultDiscount") = 0
            If IsDBNull(dtvPriceLevels(iRowIndex)("MarkUpPercent")) Then _
           dtvPriceLevels(iRowIndex)("MarkUpPercent") = 0
            If dtvPriceLevels(iRowIndex)("MarkUpPercent") Is Nothing Then _
           dtvPriceLevels(iRowIndex)("MarkUpPercent") = 0

            If bSelected = True Then
                Dim iLevel As Integer = CType(grdPriceLevelSelect.DataSource, DataView)(grdPriceLevelSelect.CurrentRowIndex)("Level")
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Editability is recalculated as the focus moves between rows, because ChangeReadOnlyColumn
    ''' works on the whole column and not on a single cell.
    ''' </summary>
    Private Sub grdPriceLevelSelect_CurrentCellChanged(sender As Object, e As EventArgs) Handles grdPriceLevelSelect.CurrentCellChanged
        Try
            Dim ldtAuto As DataView

            If grdPriceLevelSelect.DataSource Is Nothing Then Exit Sub

            ldtAuto = gdvPriceLevelSelect.DataSource

            ' An empty view returns early, before any row can be indexed.
            If ldtAuto.Count = 0 Then Exit Sub
            Dim iRowIndex As Integer = grdPriceLevelSelect.CurrentRowIndex
            ' Markup is editable only when all three hold: OriginalMarkup is non-zero, the row is
            ' selected, and chkApplyGridPct is checked. For example, a selected row with
            ' OriginalMarkup 0 stays locked.
            If Val(ldtAuto(iRowIndex).Item("OriginalMarkup").ToString) = 0 Or
                Val(ldtAuto(iRowIndex).Item("Selected")) = 0 Or
                chkApplyGridPct.Checked = False Then

                clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevelSelect, "MarkUpPercent", True, _typConnection)
            Else
                clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevelSelect, "MarkUpPercent", False, _typConnection)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' After any cell edit, both percentage columns are unlocked or locked according to the focused
    ''' row's Selected value and chkApplyGridPct. OriginalMarkup is not tested here.
    ''' </summary>
    Private Sub gdvPriceLevelSelect_CellValueChanged(sender As Object, e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs) Handles gdvPriceLevelSelect.CellValueChanged
        Try
            Dim iRowIndex As Integer = grdPriceLevelSelect.CurrentRowIndex
            Dim iColIndex As Integer = grdPriceLevelSelect.CurrentCell.ColumnNumber
            Dim bReadOnlyCol As Boolean = True
            Dim dtvPriceLevels As DataView = gdvPriceLevelSelect.DataSource

            If iRowIndex < 0 Then Return
            If grdPriceLevelSelect.DataSource Is Nothing Then Return


            ' Selected is compared with YesNoType.Yes, while the check editor stores 1 and 0.
            If CType(grdPriceLevelSelect.DataSource, DataView)(grdPriceLevelSelect.CurrentRowIndex)("Selected") = YesNoType.Yes Then
                Dim iLevel As Integer = CType(grdPriceLevelSelect.DataSource, DataView)(grdPriceLevelSelect.CurrentRowIndex)("Level")
                bReadOnlyCol = False
            Else
                bReadOnlyCol = True
            End If

            If chkApplyGridPct.Checked = False Then
                bReadOnlyCol = True
            End If

            If Me.gdvPriceLevelSelect.FocusedColumn.FieldName = "Selected" Then
            End If
            clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevelSelect, "DefaultDiscount", bReadOnlyCol, _typConnection)
            clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevelSelect, "MarkUpPercent", bReadOnlyCol, _typConnection)

            If Not gdvPriceLevelSelect.ActiveEditor Is Nothing Then
                If bReadOnlyCol Then
                    gdvPriceLevelSelect.CloseEditor()
                End If
            End If

            ' The same DBNull-to-0 normalisation as the check handler, applied after any edit to
            ' the row.
            If IsDBNull(dtvPriceLevels(iRowIndex)("DefaultDiscount")) Then _
           dtvPriceLevels(iRowIndex)("DefaultDiscount") = 0
            If dtvPriceLevels(iRowIndex)("DefaultDiscount") Is Nothing Then _
           dtvPriceLevels(iRowIndex)("DefaultDiscount") = 0
            If IsDBNull(dtvPriceLevels(iRowIndex)("MarkUpPercent")) Then _
           dtvPriceLevels(iRowIndex)("MarkUpPercent") = 0
            If dtvPriceLevels(iRowIndex)("MarkUpPercent") Is Nothing Then _
           dtvPriceLevels(iRowIndex)("MarkUpPercent") = 0

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
        End Try


    End Sub

    ''' <summary>
    ''' Marks the row whose Level equals iLevel as selected. An unselected row is also marked when
    ''' its DiscountLevel is iLevel or higher and that level was already recorded as Yes.
    ''' </summary>
    Private Sub gdvPriceLevelSelect_AutoSelectDependantPrices(ByVal iLevel As Integer)
        Try
            Dim iMinDependantLevel As Integer = 0
            Dim iLoopLevel As Integer = 0
            ' The array is indexed by level number, not by row position, and records each row's
            ' Selected value as the loop reaches it.
            Dim iSelectedLevel(grdPriceLevelSelect.Rows_Count + 1) As Integer

            ' Rows are visited in view order, so a dependency is found only if the referenced
            ' level's row came earlier in the loop.
            For Each dgrLoop As DataRowView In grdPriceLevelSelect.DataSource
                iLoopLevel = Val(dgrLoop("Level"))
                If iLoopLevel = iLevel Then
                    dgrLoop("Selected") = 1
                End If
                iSelectedLevel(iLoopLevel) = dgrLoop("Selected")
                If iSelectedLevel(iLoopLevel) <> YesNoType.Yes Then

                    iMinDependantLevel = Val(dgrLoop("DiscountLevel"))
                    If iMinDependantLevel >= iLevel AndAlso
                   iSelectedLevel(iMinDependantLevel) = YesNoType.Yes Then
                        dgrLoop("Selected") = 1
                        iSelectedLevel(iLoopLevel) = YesNoType.Yes
                    End If

                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Places a visible control 3 pixels below ctlLastControl and moves its label and any browse
    ''' button to the same top. It then makes that control the new anchor through the ByRef
    ''' argument; a hidden control leaves the anchor unchanged.
    ''' </summary>
    Private Sub SetControlPosition(ByRef ctlLastControl As Control, ByVal ctlCurrentControl As Control, Optional lblCurrentLabel As LANTAVIA_DX_Controls.LANTAVIA_DX_Label = Nothing)
        Try
            If clsCommonFunctions.IsControlVisible(ctlCurrentControl, _typConnection) Then
                ctlCurrentControl.Top = ctlLastControl.Top + ctlLastControl.Height + 3
                If lblCurrentLabel IsNot Nothing Then
                    lblCurrentLabel.Top = ctlCurrentControl.Top
                End If

                ' The browse button has to be moved on its own, because it does not follow the
                ' textbox when the textbox is moved.
                If TypeOf ctlCurrentControl Is LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced Then
                    If CType(ctlCurrentControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced).BrowseButton IsNot Nothing Then
                        CType(ctlCurrentControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced).BrowseButton.Top = ctlCurrentControl.Top
                    End If
                End If

                ctlLastControl = ctlCurrentControl
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Sub


End Class
