' Edits and saves the list of price levels in a grid. On load the form reads a maximum level
' count, binds the stored levels to the grid and keeps one blank entry row at the end while the
' row count is below that maximum. Each cell change locks or unlocks the editable columns for the
' current row. Save checks that the coded levels run in sequence, turns the grid view into
' cls_PriceLevel objects, stores them and reloads the grid. Initialise builds the column layout,
' and calling it again has no effect.
Option Explicit On

Imports LANTAVIAGrid
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Public Class frmPriceLevel

    ''' <summary>
    ''' Created in the constructor with the "PRICE_LEVEL" key; Load reads MAX_PRICE_LEVEL through
    ''' it.
    ''' </summary>
    Private _typDefaultValueVar As clsDefaultValueVar
    ''' <summary>
    ''' Caps the grid: AddNewPriceLevelLine adds no blank row once the view holds this many rows,
    ''' and rows whose index reaches it are locked. Because Load parses it with Val, a non-numeric
    ''' setting gives 0, which locks every row and stops any blank row from being added.
    ''' </summary>
    Private _iMaxPriceLevel As Integer
    ''' <summary>
    ''' Filled by SaveFormToClass and passed straight to SavePriceLevels, so it only holds current
    ''' data right after a successful conversion.
    ''' </summary>
    Private _typPriceLevel() As cls_PriceLevel
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        MyBase.New()

        _typConnection = typConnection
        _typDefaultValueVar = New clsDefaultValueVar(typConnection, "PRICE_LEVEL")

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Builds one style mapped to "Table". Display order follows the Add sequence below, not the
    ''' order of the SetGridCol calls. Active, Editable, IsDefault and ID are given width 0.
    ''' </summary>
    Private Sub SetTableStyle()
        Try
            ' Prevents a second style from being added when Initialise runs more than once.
            If grdPriceLevel.TableStyles.Count() > 0 Then Exit Sub

            Dim tsHeader As New clsXtraDBGridTableStyle(Me.grdPriceLevel)
            tsHeader.MappingName = "Table"
            tsHeader.AllowSorting = True
            tsHeader.RowHeadersVisible = False

            Dim pDefault As New DataGridTextColumn

            Dim pCode As New DataGridTextColumn
            Dim pDescription As New DataGridTextColumn
            Dim pLevel As New DataGridTextColumn
            Dim pDiscount As New DataGridTextColumn
            Dim pMarkUp As New DataGridTextColumn
            Dim pActive As New DataGridBoolSelectFullRow
            Dim pEditable As New DataGridBoolSelectFullRow
            Dim pID As New DataGridTextColumn

            gcmlFunction.SetGridCol(pCode, "Code", "Code", 150, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(pDescription, "Description", "Description", 200, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(pDiscount, "DefaultDiscount", "Default Discount", 100, HorizontalAlignment.Right, "", 1)
            pDiscount.Format = _typConnection.chlHandler.Language.Formats("Decimal")
            gcmlFunction.SetGridCol(pMarkUp, "MarkUpPercent", "Markup Percent", 100, HorizontalAlignment.Right, "", 1)
            pMarkUp.Format = _typConnection.chlHandler.Language.Formats("Decimal")
            gcmlFunction.SetGridCol(pLevel, "DiscountLevel", "Level", 100, HorizontalAlignment.Center, "", 1)
            gcmlFunction.SetGridCol(pActive, "Active", "Active", 0, HorizontalAlignment.Left, "", 1)
            ' Blank cells, such as those in the row added by AddNewPriceLevelLine, show Active as
            ' Yes.
            pActive.NullValue = LANTAVIA.Enums.YesNoType.Yes
            gcmlFunction.SetGridCol(pEditable, "Editable", "", 0, HorizontalAlignment.Left, "", 1)
            pEditable.NullValue = LANTAVIA.Enums.YesNoType.Yes
            gcmlFunction.SetGridCol(pDefault, "IsDefault", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(pID, "ID", "", 0, HorizontalAlignment.Left, "", 1)

            With tsHeader.GridColumnStyles
                .Add(pCode)
                .Add(pDescription)
                .Add(pLevel)
                .Add(pDiscount)
                .Add(pMarkUp)
                .Add(pActive)
                .Add(pEditable)
                .Add(pDefault)
                .Add(pID)
            End With
            Me.grdPriceLevel.TableStyles.Add(tsHeader)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub frmPriceLevel_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Must be read before LoadPriceLevelToGrid, because AddNewPriceLevelLine compares the
            ' row count against this value.
            _iMaxPriceLevel = CInt(Val(_typDefaultValueVar.GetValue("MAX_PRICE_LEVEL", LANTAVIA.Enums.EnumReturnValue.Value)))

            LoadPriceLevelToGrid()
            ' Locks every editable column until the user moves to a cell, which then sets the lock
            ' for that row.
            SetGridColumnsReadOnly(True, False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub grdPriceLevel_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdPriceLevel.Resize
        Try
            ' Passes the Description column with 200, the same width SetTableStyle gives that
            ' column.
            gcmlFunction.ResizeGrid(Me.grdPriceLevel, Me.grdPriceLevel.ColIndex("Description"), 200)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub LoadPriceLevelToGrid()
        Try
            ' Replaces the whole data source, so any unsaved edits are dropped. This also happens
            ' when SavePriceLevel reloads after saving.
            grdPriceLevel.DataSource = clsPriceLevel.GetPriceLevel(_typConnection)

            AddNewPriceLevelLine()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Sub Initialise()
        Try
            SetTableStyle()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    Private Sub grdPriceLevel_CurrentCellChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles grdPriceLevel.CurrentCellChanged
        Try
            Dim typGrid As XtraDBGrid = grdPriceLevel

            Dim iRow As Integer = typGrid.CurrentRowIndex
            If iRow < 0 Then Exit Sub
            ' A row is locked when IsDefault is above zero or its index is at or past the maximum.
            ' For example, with a maximum of 5, index 5 (the sixth row) is locked. A blank
            ' IsDefault converts to "" and Val gives 0, so new rows stay editable.
            Dim bIsDefaultValue As Boolean = Val(typGrid.Item(iRow, typGrid.ColIndex("IsDefault")).ToString) > 0 Or iRow >= _iMaxPriceLevel

            ' Only the first row passes True, so MarkUpPercent stays editable there even when
            ' that row is locked.
            SetGridColumnsReadOnly(bIsDefaultValue, iRow = 0)

            ' Runs on every cell change, so after a code is typed into the blank last row, the
            ' next move adds a fresh blank row.
            AddNewPriceLevelLine()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Only these five columns are toggled, and Active, Editable, IsDefault and ID are left as they
    ''' are. The settings are applied to gdvPriceLevel, not grdPriceLevel.
    ''' </summary>
    Private Sub SetGridColumnsReadOnly(ByVal bReadOnly As Boolean, ByVal bAsFirstRow As Boolean)
        Try
            clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevel, "Code", bReadOnly, _typConnection)
            clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevel, "Description", bReadOnly, _typConnection)
            clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevel, "DefaultDiscount", bReadOnly, _typConnection)
            clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevel, "DiscountLevel", bReadOnly, _typConnection)

            ' If the row is the first, then even if the row is not editable, then allow editing markup percent
            If bAsFirstRow Then
                clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevel, "MarkUpPercent", False, _typConnection)
            Else
                clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevel, "MarkUpPercent", bReadOnly, _typConnection)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            SavePriceLevel()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Function ValidateForm() As Boolean
        Dim bReturn As Boolean = False

        Try
            ' Rows with an empty Code, such as the blank entry row, are skipped. A coded row with
            ' no DiscountLevel makes Convert.ToInt32 throw, so the error handler runs and the
            ' method returns False.
            Dim filteredSortedList = CType(grdPriceLevel.DataSource, DataView).
                                         Cast(Of DataRowView)().
                                         Where(Function(row) Not String.IsNullOrEmpty(row("Code").ToString())).
                                         OrderBy(Function(row) Convert.ToInt32(row("DiscountLevel"))).
                                         ToList()

            ' Validate price levels to ensure they are sequential
            If filteredSortedList.Count > 0 Then
                ' Levels must form an unbroken run starting at the lowest value, not necessarily
                ' at 1. For example, 2,3,4 passes. 1,2,4 fails at i=2, where 3 is expected.
                ' Duplicates such as 1,1,2 fail at i=1.
                Dim initialLevel As Integer = Convert.ToInt32(filteredSortedList(0)("DiscountLevel"))
                For i As Integer = 0 To filteredSortedList.Count - 1
                    Dim actualLevel As Integer = Convert.ToInt32(filteredSortedList(i)("DiscountLevel"))
                    Dim expectedLevel As Integer = initialLevel + i
                    If actualLevel <> expectedLevel Then
                        _typConnection.chlHandler.MLMsg_Handler("frmPriceLevel_1", MsgBoxStyle.Exclamation)
                        Return False
                    End If
                Next
            End If

            ' Also reached when no row has a code, so an empty grid passes validation.
            bReturn = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    Private Function SaveFormToClass() As Boolean
        Dim bReturn As Boolean = False
        Dim typGridSource As DataView

        Try
            ' ValidateForm has already shown its message, and leaving here returns the default
            ' False.
            If Not ValidateForm() Then Exit Function

            typGridSource = grdPriceLevel.DataSource
            _typPriceLevel = clsPriceLevel.GetPriceLevels(typGridSource, _typConnection)
            ' An empty result counts as failure, so SavePriceLevel stores nothing.
            bReturn = (_typPriceLevel.Length > 0)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    Private Sub SavePriceLevel()

        Try
            If Not SaveFormToClass() Then
                Exit Sub
            End If

            If clsPriceLevel.SavePriceLevels(_typPriceLevel, _typConnection) Then
                ' Reloads only after a successful save. The reload rebuilds the grid from storage
                ' and appends a new blank row.
                LoadPriceLevelToGrid()
                _typConnection.chlHandler.MLMsg_Handler("stdSaved", MsgBoxStyle.Information)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub AddNewPriceLevelLine()
        Dim typGridView As DataView

        Try
            If grdPriceLevel.DataSource Is Nothing Then Exit Sub
            typGridView = grdPriceLevel.DataSource
            ' Once the view holds the maximum number of rows, no blank row is added, so the user
            ' cannot enter more levels.
            If typGridView.Count >= _iMaxPriceLevel Then Exit Sub

            Dim bAddNewRow As Boolean
            If typGridView.Count = 0 Then
                bAddNewRow = True
            Else
                ' A blank row is added only when the last row already has a Code, so repeated
                ' calls from CurrentCellChanged never stack up empty rows.
                If typGridView.Item(typGridView.Count - 1)("Code").ToString <> "" Then
                    bAddNewRow = True
                End If
            End If

            If bAddNewRow Then
                ' The row is added to the underlying table with every column empty, and the null
                ' values set in SetTableStyle show Active and Editable as Yes.
                typGridView.Table.Rows.Add(typGridView.Table.NewRow())
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
